Imports System.Drawing
Imports System.Reflection
Imports System.Windows.Forms
Imports prjForeign
Imports Xunit

''' <summary>
''' The grids as the host shows them.
''' </summary>
Public Class ViewTests

    ''' <summary>
    ''' Setting TypeForeign picks which list's PictureBox the control shows. The name follows the
    ''' enum value plus one, and child index 0 means it sits in front of the others.
    ''' </summary>
    <Fact>
    Public Sub TypeForeignBringsItsGridToTheFront()
        Using H As New Harness
            H.Quotes.TypeForeign = ForeignType.ForeignExchange
            H.Load()
            For Each Shown In {ForeignType.ForeignExchange, ForeignType.Commod, ForeignType.ForeignIndex}
                H.Quotes.TypeForeign = Shown
                Assert.Equal("PictureBox" & (Shown + 1), H.Quotes.PictureBox.Name)
                Assert.Equal(0, H.Quotes.Controls.GetChildIndex(H.Quotes.PictureBox))
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Colours set after a load are applied to the grids already filled, with no reload.
    ''' </summary>
    <Fact>
    Public Sub AppearanceSetAfterLoadChangesAllThreeGrids()
        Using H As New Harness
            H.Load()
            Dim Grids = {H.Quotes.oGridIndex, H.Quotes.oGridExChg, H.Quotes.oGridComm}
            H.Quotes.UpColor = Color.Orange
            H.Quotes.DownColor = Color.Magenta
            H.Quotes.NoChgColor = Color.Gray
            ' N225 is up, DJI down, HSI unchanged; EUR/USD up, GOLD up
            Assert.Equal({Color.Orange, Color.Magenta, Color.Gray}, {4, 3, 5}.Select(Function(r) Grids(0).ForeColorMatrix(r, 1)))
            Assert.Equal({Color.Orange, Color.Orange}, {Grids(1).ForeColorMatrix(3, 7), Grids(2).ForeColorMatrix(2, 8)})
            H.Quotes.PrevColor = Color.Pink
            H.Quotes.DateTimeColor = Color.Gold
            H.Quotes.NormalColor = Color.Tan
            H.Quotes.HeaderBgColor = Color.Maroon
            H.Quotes.FontHeaderColor = Color.Khaki
            H.Quotes.BgColor = Color.Teal
            H.Quotes.GridColor = Color.Olive
            For Each G In Grids
                ' The per-column colours of the first data row are checked in every grid: column 2
                ' takes PrevColor, column 3 the up colour, column 9 DateTimeColor, and columns 10
                ' and 11 NormalColor.
                Assert.Equal({Color.Pink, Color.Orange, Color.Gold, Color.Tan, Color.Tan}, {2, 3, 9, 10, 11}.Select(Function(c) G.ForeColorMatrix(2, c)))
                Assert.Equal({Color.Maroon, Color.Khaki}, {G.BackColorMatrix(1, 5), G.ForeColorMatrix(1, 5)})
                ' BgColor covers both the control background and the data cell backs, while
                ' GridColor becomes the border.
                Assert.Equal({Color.Teal, Color.Teal, Color.Olive}, {G.BackColor, G.BackColorMatrix(2, 6), G.BorderColor})
            Next
            ' a bigger font measures larger minimum widths
            Dim Narrow As Single = Grids(0).ColumnWidth(8)
            ' The minimum column width is measured from the text with the current font, so a
            ' 24-point font widens column 8. The size also reaches the commodity grid.
            H.Quotes.FontSize = 24
            Assert.True(Grids(0).ColumnWidth(8) > Narrow)
            Assert.Equal(24, Grids(2).FontSize)
        End Using
    End Sub

    <Fact>
    Public Sub ClicksRaiseTheirEvents()
        Using H As New Harness
            H.Quotes.TypeForeign = ForeignType.ForeignIndex
            H.Load()
            Dim G = H.Quotes.oGridIndex
            H.Events.Clear()
            ' A press on a symbol activates the control, asks to open the symbol and starts a drag
            ' carrying its Chg colour. A press on a header cell opens with an empty symbol.
            H.Mouse("OnMouseDown", G, 3, 1)
            H.Mouse("OnMouseDown", G, 1, 3)
            ' Only a double click on column 6 raises DoubleClickColumn; column 5 raises nothing. A
            ' release on column 11 opens the row's reference, and HSI has none to open.
            H.Mouse("OnMouseDoubleClick", G, 3, 6, 2)
            H.Mouse("OnMouseDoubleClick", G, 3, 5, 2)
            H.Mouse("OnMouseUp", G, 3, 11)
            H.Mouse("OnMouseUp", G, 5, 11)
            Assert.Equal({"Activated", "OpenWith DJI", "Drag DJI Red", "Activated", "OpenWith ",
                          "DoubleClickColumn DJI 3 6", "OpenReference www.dji.example"}, H.Events)
            ' below the last row there is no cell
            Assert.False(G.OnMouseDown(5, H.Quotes.PictureBox.Height - 1))
        End Using
    End Sub

    <Fact>
    Public Sub HoverShowsTheNameAndTheHandCursor()
        Using H As New Harness
            H.Quotes.TypeForeign = ForeignType.ForeignIndex
            H.Load()
            Dim G = H.Quotes.oGridIndex
            ' ToolTip1 is not public, so reflection reads it from the instance.
            Dim Tip = CType(GetType(wcForeign).GetProperty("ToolTip1", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(H.Quotes), ToolTip)
            H.Events.Clear()
            ' Hovering the symbol shows its full name as the tip. Columns 6 and 11 also give the
            ' hand cursor, but the holiday cell in row 4 gives the default cursor.
            H.Mouse("OnMouseMove", G, 3, 1)
            Assert.Equal("Dow Jones Industrial Average", Tip.GetToolTip(H.Quotes.PictureBox))
            Assert.Equal(Cursors.Hand, H.Quotes.PictureBox.Cursor)
            H.Mouse("OnMouseMove", G, 3, 6)
            Assert.Equal(Cursors.Hand, H.Quotes.PictureBox.Cursor)
            H.Mouse("OnMouseMove", G, 3, 11)
            Assert.Equal(Cursors.Hand, H.Quotes.PictureBox.Cursor)
            H.Mouse("OnMouseMove", G, 4, 10)
            Assert.Equal(Cursors.Default, H.Quotes.PictureBox.Cursor)
            Assert.Equal({"MouseOverColumn DJI", "MouseLeaveColumn False", "MouseLeaveColumn False", "MouseOverColumn www.dji.example",
                          "MouseLeaveColumn False", "MouseOverColumn Bank Holiday"}, H.Events)
        End Using
    End Sub

    ''' <summary>
    ''' Column widths are percentages of the PictureBox width. At W = 1200, column 1 gets round(11 *
    ''' 1200 / 100) = 132 and column 11 gets 216.
    ''' </summary>
    <Fact>
    Public Sub ColumnWidthsFollowTheWidthButNotBelowTheMinimum()
        Using H As New Harness
            H.Load()
            Dim G = H.Quotes.oGridComm
            H.Quotes.Dock = DockStyle.None
            H.Quotes.Width = 1200
            Dim W As Integer = H.Quotes.PictureBox.Width
            Assert.Equal({Math.Round(11 * W / 100), Math.Round(18 * W / 100)}, {G.ColumnWidth(1), G.ColumnWidth(11)})
            ' At 100 wide the percentage falls below the measured width of the longest reference
            ' text, so that measured minimum wins.
            H.Quotes.Width = 100
            Using Dc As Graphics = H.Quotes.PictureBox.CreateGraphics(), F As New Font("Tahoma", 9)
                Assert.Equal(Math.Round(Dc.MeasureString("www.quoteinfo.example", F).Width), G.ColumnWidth(11))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub ServerTimeTextKeepsThePartAfterTheFirstSpace()
        Using Quotes As New wcForeign
            ' Only the text after the first space is kept, and a value without a space is returned
            ' whole.
            Assert.Equal("10:20:30", Quotes.FormatDateForDateTimeServer("2008-09-14 10:20:30", "HH:mm:ss"))
            Assert.Equal("10:20:30", Quotes.FormatDateForDateTimeServer("10:20:30", "HH:mm:ss"))
        End Using
    End Sub

End Class
