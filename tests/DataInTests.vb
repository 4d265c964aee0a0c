Imports System.Drawing
Imports prjForeign
Imports Xunit

''' <summary>
''' Broadcast messages through DataIn.
''' </summary>
Public Class DataInTests

    ''' <summary>
    ''' A FRIDX message for the prefixed symbol reaches row 3 of the index grid, which shows the
    ''' symbol without the prefix.
    ''' </summary>
    <Fact>
    Public Sub ForeignMessagesUpdateTheirRows()
        Using H As New Harness
            H.Quotes.TypeForeign = ForeignType.ForeignIndex
            H.Quotes.SymbolPrefixForeignIndex = "FI."
            H.Load()
            H.Quotes.DataIn("FRIDX,FI.DJI;44120.50;44130;44310.75;43980.10;44200;79.5;0.18;2026-12-16 10:20:30")
            With H.Quotes.oGridIndex
                ' Columns 1, 6, 7, 8 and 9 hold the symbol, Close, change, percent change and the
                ' time part of the date, with numbers at two decimals.
                Assert.Equal({"DJI", "44,200.00", "79.50", "0.18", "10:20:30"}, {1, 6, 7, 8, 9}.Select(Function(c) .TextMatrix(3, c)))
                ' A rise colours the symbol, Close and change with UpColor, while Prev in column 2
                ' keeps PrevColor.
                Assert.Equal({Color.Lime, Color.Lime, Color.Lime, Color.White}, {1, 6, 7, 2}.Select(Function(c) .ForeColorMatrix(3, c)))
                ' Close flashes once on the grid shown
                Assert.Equal(Color.Blue, .BackColorMatrix(3, 6))
                ' Waits up to 5 seconds for the flash to end, after which the cell is back to
                ' BgColor.
                Harness.Pump(Function() .BackColorMatrix(3, 6) <> Color.Blue, 5)
                Assert.Equal(Color.Black, .BackColorMatrix(3, 6))
            End With
            ' Exchange rates show four decimals, and a fall takes DownColor.
            H.Quotes.DataIn("FOREX,EUR/USD;1.0450;1.0452;1.0510;1.0431;1.04;-0.005;-0.48;10:21:00")
            With H.Quotes.oGridExChg
                Assert.Equal({"1.0400", "-0.0050", "10:21:00"}, {6, 7, 9}.Select(Function(c) .TextMatrix(3, c)))
                Assert.Equal(Color.Red, .ForeColorMatrix(3, 7))
                ' not the grid shown: no flash
                Assert.NotEqual(Color.Blue, .BackColorMatrix(3, 6))
            End With
            ' A zero change takes NoChgColor.
            H.Quotes.DataIn("COMMOD,GOLD;2650.40;2651;2672.30;2645.10;2650.40;0;0;10:22:00")
            Assert.Equal({"2,650.40", "0.00"}, {6, 7}.Select(Function(c) H.Quotes.oGridComm.TextMatrix(2, c)))
            Assert.Equal(Color.Yellow, H.Quotes.oGridComm.ForeColorMatrix(2, 7))
            Assert.DoesNotContain(H.Events, Function(e) e.StartsWith("SendErrorMsg"))
        End Using
    End Sub

    ''' <summary>
    ''' These are messages that must change nothing: empty text, an unknown type, an unknown symbol,
    ''' and a known symbol while bForCommAuth is False.
    ''' </summary>
    <Fact>
    Public Sub DataInLeavesAloneWhatItDoesNotTake()
        Using H As New Harness
            Const Gold As String = "COMMOD,GOLD;2650.40;2651;2672.30;2645.10;2700;49.6;1.87;10:22:00"
            H.Quotes.LoadControl()
            H.Quotes.DataIn(Gold)
            H.Load()
            Dim Before As String = Snapshot(H.Quotes)
            H.Quotes.DataIn("")
            H.Quotes.DataIn("TRADE,GOLD;2650.40;2651;2672.30;2645.10;2700;49.6;1.87;10:22:00")
            H.Quotes.DataIn("COMMOD,PLATINUM;950;951;960;940;955;5;0.53;10:22:00")
            H.Quotes.bForCommAuth = False
            H.Quotes.DataIn(Gold)
            Assert.Equal(Before, Snapshot(H.Quotes))
            ' Close keeps the service's 2668.90, although both GOLD messages carried 2700.
            Assert.Equal("2668.90", H.Quotes.oGridComm.TextMatrix(2, 6))
            ' a field that is no number reads as 0
            H.Quotes.bForCommAuth = True
            H.Quotes.DataIn("COMMOD,GOLD;2650.40;x;2672.30;2645.10;2700;49.6;1.87;10:22:00")
            Assert.Equal({"0.00", "2,700.00"}, {3, 6}.Select(Function(c) H.Quotes.oGridComm.TextMatrix(2, c)))
            ' A field read as 0 is coloured as no change.
            Assert.Equal(Color.Yellow, H.Quotes.oGridComm.ForeColorMatrix(2, 3))
            Assert.DoesNotContain(H.Events, Function(e) e.StartsWith("SendErrorMsg"))
        End Using
    End Sub

    <Fact>
    Public Sub IUUpdatesTheSETRow()
        Using H As New Harness
            H.Load()
            ' Prev = Close - Chg; Open kept; High follows Close up; Low kept
            H.Quotes.DataIn("IU,SET;;1500;;;1512.5;17.5;1.17;10:21:00")
            ' Columns 2 to 6 are Prev, Open, High, Low and Close; the message's Open of 1500 is
            ' not taken.
            Assert.Equal({1495, 1496.1, 1512.5, 1490.2, 1512.5}, SetRow(H))
            Assert.Equal("10:21:00", H.Quotes.oGridIndex.TextMatrix(2, 9))
            ' Low follows Close down
            H.Quotes.DataIn("IU,SET;;1500;;;1485;-10;-0.67;10:22:00")
            Assert.Equal({1495, 1496.1, 1512.5, 1485, 1485}, SetRow(H))
            Assert.Equal(Color.Red, H.Quotes.oGridIndex.ForeColorMatrix(2, 7))
            ' more than 17 fields: the totals
            H.Quotes.DataIn("IU,SET;;1500;;;1490;-5;-0.33;10:23:00;;;;;;;;;98765;4321")
            ' Field 18 (98765) goes to column 5 and field 19 (4321) to column 4, in place of Low
            ' and High.
            Assert.Equal({1495, 1496.1, 4321, 98765, 1490}, SetRow(H))
            ' a zero Open clears Open, High and Low
            H.Quotes.DataIn("IU,SET;;0;;;1490;-5;-0.33;10:24:00")
            Assert.Equal({1495, 0, 0, 0, 1490}, SetRow(H))
            Assert.DoesNotContain(H.Events, Function(e) e.StartsWith("SendErrorMsg"))
        End Using
    End Sub

    Private Shared Function SetRow(ByVal H As Harness) As Double()
        ' CDbl reads the formatted text back, such as "1,495.00", under the current culture.
        Return Enumerable.Range(2, 5).Select(Function(c) CDbl(H.Quotes.oGridIndex.TextMatrix(2, c))).ToArray()
    End Function

    Private Shared Function Snapshot(ByVal Quotes As wcForeign) As String
        Return String.Join("|", {Quotes.oGridIndex, Quotes.oGridExChg, Quotes.oGridComm}.SelectMany(
            Function(g) Enumerable.Range(1, g.Rows).SelectMany(Function(r) LoadTests.Row(g, r))))
    End Function

End Class
