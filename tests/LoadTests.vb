Imports System.Drawing
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Web.Services.Protocols
Imports prjForeign
Imports Xunit

''' <summary>
''' The lists from the quote service, the connection settings, and the errors.
''' </summary>
Public Class LoadTests

    ''' <summary>
    ''' Loading fills all three grids from a single LoadControl pass. The events must come in
    ''' exactly this order: one StartGetWs per list (index, exchange, commodity), then one
    ''' LoadComplete. Reordering the requests or raising an extra event fails this test.
    ''' </summary>
    <Fact>
    Public Sub LoadControlFillsTheThreeGridsFromTheService()
        Using H As New Harness
            H.Load()
            Assert.Equal({"StartGetWs  ForeignIndex", "StartGetWs  ForeignExChange", "StartGetWs  ForeignCommod", "LoadComplete  "}, H.Events)
            With H.Quotes.oGridIndex
                Assert.Equal(5, .Rows)
                ' The Row helper reads columns 1 to 11 of a row, so this checks every header text
                ' of the index grid at once.
                Assert.Equal({"Symbol", "Prev", "Open", "High", "Low", "Close", "Chg", "%Chg", "EndOfDay", "Holiday", "Reference"}, Row(H.Quotes.oGridIndex, 1))
                Assert.Equal(Color.Navy, .BackColorMatrix(1, 4))
                Assert.Equal(Color.White, .ForeColorMatrix(1, 4))
                ' The numbers are derived from the others. Chg is Close minus Prev: 43985.20 -
                ' 44120.50 = -135.30, shown as -135.3. %Chg is Chg over Prev times 100: -135.3 /
                ' 44120.50 * 100 = -0.3067, rounded to -0.31.
                Assert.Equal({"DJI", "44120.50", "44130.00", "44310.75", "43980.10", "43985.20", "-135.3", "-0.31", "2026-12-15", "", "www.dji.example"}, Row(H.Quotes.oGridIndex, 3))
                ' The cell holds the plain number text, while the thousands-and-two-decimals
                ' display format is kept separately per cell.
                Assert.Equal("#,##0.00", .FormatStringMatrix(3, 6))
                Assert.Equal(clsGridList.TextAlign.Right, .TextAlignMatrix(3, 6))
                Assert.Equal(clsGridList.TextAlign.Left, .TextAlignMatrix(3, 11))
                Assert.True(.TextUnderlineMatrix(3, 6) AndAlso .TextUnderlineMatrix(3, 11))
                ' The Chg column takes its colour from the sign of the change. DJI falls (red),
                ' row 4 rises (lime) and HSI in row 5 is unchanged (yellow).
                Assert.Equal(Color.Red, .ForeColorMatrix(3, 7))
                Assert.Equal(Color.Lime, .ForeColorMatrix(4, 7))
                Assert.Equal(Color.Yellow, .ForeColorMatrix(5, 7))
                Assert.Equal(Color.White, .ForeColorMatrix(3, 2))
                Assert.Equal(Color.Cyan, .ForeColorMatrix(3, 9))
                Assert.Equal(Color.Silver, .ForeColorMatrix(3, 11))
                ' Row 4 carries a holiday text, whereas HSI below has neither a holiday nor a
                ' reference, so those cells stay Nothing rather than an empty string.
                Assert.Equal("Bank Holiday", .TextMatrix(4, 10))
                ' HSI comes without Ref and Holiday
                Assert.Equal({"HSI", Nothing, Nothing}, {.TextMatrix(5, 1), .TextMatrix(5, 10), .TextMatrix(5, 11)})
            End With
            Assert.Equal(4, H.Quotes.oGridExChg.Rows)
            ' The exchange values follow the same rule with four decimals. 1.0498 - 1.0450 =
            ' 0.0048, and 0.0048 / 1.0450 * 100 = 0.4593. The leading space in " EUR/USD" is part
            ' of the expected text.
            Assert.Equal({" EUR/USD", "1.0450", "1.0498", "0.0048", "0.4593"}, {1, 2, 6, 7, 8}.Select(Function(c) H.Quotes.oGridExChg.TextMatrix(3, c)))
            Assert.Equal("#,##0.0000", H.Quotes.oGridExChg.FormatStringMatrix(3, 6))
            Assert.Equal(4, H.Quotes.oGridComm.Rows)
            Assert.Equal("GOLD", H.Quotes.oGridComm.TextMatrix(2, 1))
        End Using
    End Sub

    ''' <summary>
    ''' With a list's authorisation switched off, no request is sent for it and its grid keeps only
    ''' the header row. The other lists still load normally.
    ''' </summary>
    <Fact>
    Public Sub AListNotAuthorisedKeepsItsHeaderAndSendsNothing()
        Using H As New Harness
            H.Quotes.bForExChgAuth = False
            H.Load()
            Assert.DoesNotContain("StartGetWs  ForeignExChange", H.Events)
            Assert.Equal(1, H.Quotes.oGridExChg.Rows)
            Assert.Equal("Symbol", H.Quotes.oGridExChg.TextMatrix(1, 1))
            Assert.Equal(5, H.Quotes.oGridIndex.Rows)
        End Using
    End Sub

    <Fact>
    Public Sub AServiceThatIsNotThereGivesErrorsAndLoadCompleteAllTheSame()
        Using H As New Harness
            ' FreePort supplies a port with nothing listening, so every request fails. Each
            ' completion handler then reports its own error, and the grids keep only their
            ' headers.
            H.Quotes.URL = "http://localhost:" & Harness.FreePort() & "/"
            H.Load()
            Assert.Contains("SendErrorMsg Sub wsIndex_ReturnValueCompleted", H.Events)
            Assert.Contains("SendErrorMsg Sub wsExChg_ReturnValueCompleted", H.Events)
            Assert.Contains("SendErrorMsg Sub wsComm_ReturnValueCompleted", H.Events)
            Assert.Equal(1, H.Quotes.oGridIndex.Rows)
            Assert.Equal("Symbol", H.Quotes.oGridComm.TextMatrix(1, 1))
        End Using
    End Sub

    ''' <summary>
    ''' The settings go into the request: through the proxy, in HTTP/1.0 without keep-alive, as
    ''' SOAP 1.2; the timeout ends a call that gets no answer.
    ''' </summary>
    <Fact>
    Public Sub ConnectionSettingsGoIntoTheRequests()
        ' Port 0 lets the system pick a free port. The listener plays a proxy that reads the
        ' request but never answers it.
        Dim Proxy As New TcpListener(IPAddress.Loopback, 0)
        Proxy.Start()
        Using H As New Harness
            ' A host under .invalid cannot resolve, so a request reaching the listener can only
            ' have gone through the proxy.
            H.Quotes.URL = "http://quotes.invalid/Service.asmx"
            H.Quotes.SetIProxy = New WebProxy("http://localhost:" & CType(Proxy.LocalEndpoint, IPEndPoint).Port & "/")
            H.Quotes.SetMyHttpVersion = HttpVersion.Version10
            H.Quotes.SetMyKeepAlive = False
            H.Quotes.SetMySoapVersion = SoapProtocolVersion.Soap12
            H.Quotes.SetMyTimeOut = 2000
            ' With exchange and commodity switched off, only the index request is sent, so the
            ' single accepted connection is that one.
            H.Quotes.bForExChgAuth = False
            H.Quotes.bForCommAuth = False
            H.Quotes.LoadControl()
            Dim Accepted = Proxy.AcceptTcpClientAsync()
            Assert.True(Accepted.Wait(10000))
            Dim Request As New StringBuilder
            Dim Buffer(4095) As Byte
            Dim Stream = Accepted.Result.GetStream()
            ' Reading stops at the closing SOAP envelope tag, or when Read returns 0 because the
            ' other side closed the stream.
            Do Until Request.ToString().Contains("</soap:Envelope>")
                Dim Count As Integer = Stream.Read(Buffer, 0, Buffer.Length)
                If Count = 0 Then Exit Do
                Request.Append(Encoding.UTF8.GetString(Buffer, 0, Count))
            Loop
            Dim Text As String = Request.ToString()
            ' A request sent through a proxy names the absolute URI in its request line, followed
            ' here by the forced HTTP/1.0.
            Assert.StartsWith("POST http://quotes.invalid/Service.asmx HTTP/1.0", Text)
            ' application/soap+xml is the SOAP 1.2 content type; SOAP 1.1 would send text/xml.
            Assert.Contains("application/soap+xml", Text)
            Assert.DoesNotContain("keep-alive", Text.ToLower())
            Assert.Contains("<key>KEY</key><code>020</code>", Text)
            ' The listener never replies, so only the 2000 ms timeout can end the index call. The
            ' error event therefore shows the timeout took effect.
            H.Load()
            Assert.Contains("SendErrorMsg Sub wsIndex_ReturnValueCompleted", H.Events)
            Accepted.Result.Close()
        End Using
        Proxy.Stop()
    End Sub

    ''' <summary>
    ''' Columns are 1-based, so the returned array holds columns 1 through 11 of row R.
    ''' </summary>
    Public Shared Function Row(ByVal Grid As clsGridList.clsGridList, ByVal R As Integer) As String()
        Return Enumerable.Range(1, 11).Select(Function(c) Grid.TextMatrix(R, c)).ToArray()
    End Function

End Class
