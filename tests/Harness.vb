Imports System.Drawing
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms
Imports prjForeign
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A host for one wcForeign on a shown form, as a trading program hosts it: it records the
''' events the control raises and pumps the form's messages.
''' </summary>
Public Class Harness
    Implements IDisposable

    Private Shared ServiceUrl As String
    ''' <summary>
    ''' Captured before New replaces it, and put back by Dispose.
    ''' </summary>
    Private ReadOnly OldContext As SynchronizationContext = SynchronizationContext.Current
    Public ReadOnly Form As New Form With {.Size = New Size(1000, 300)}
    Public WithEvents Quotes As New wcForeign With {.Dock = DockStyle.Fill}
    ''' <summary>
    ''' Each entry is the event name and its arguments, joined by single spaces.
    ''' </summary>
    Public ReadOnly Events As New List(Of String)

    ''' <summary>
    ''' The stand-in quote service, started once on a free loopback port.
    ''' </summary>
    Public Shared Function QuoteServiceUrl() As String
        If ServiceUrl Is Nothing Then
            Dim Port As Integer = FreePort()
            ' The thread is a background one because the service's Main never returns.
            Dim Server As New Thread(Sub() QuoteService.QuoteService.Main({Port.ToString()})) With {.IsBackground = True}
            Server.Start()
            ServiceUrl = "http://localhost:" & Port & "/"
            Dim Started As Date = Now
            ' Polls with a TCP connect every 50 ms for up to 10 seconds until the listener
            ' accepts; on timeout the URL is returned anyway.
            Do Until Now > Started.AddSeconds(10)
                Try
                    Using Client As New TcpClient("localhost", Port)
                        Exit Do
                    End Using
                Catch ex As SocketException
                    Thread.Sleep(50)
                End Try
            Loop
        End If
        Return ServiceUrl
    End Function

    Public Shared Function FreePort() As Integer
        ' Port 0 lets the system pick a free loopback port, and the listener is stopped so the
        ' service can take that port.
        Dim Listener As New TcpListener(IPAddress.Loopback, 0)
        Listener.Start()
        FreePort = CType(Listener.LocalEndpoint, IPEndPoint).Port
        Listener.Stop()
    End Function

    ''' <summary>
    ''' Sets the control up as the example does, pointed at the stand-in, and shows it.
    ''' </summary>
    Public Sub New()
        ' A Windows Forms context on the test thread makes ReturnValueCompleted and posted flash
        ' ends arrive on this thread, where Pump's DoEvents runs them.
        SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
        Quotes.URL = QuoteServiceUrl()
        Quotes.KeyAuth = "KEY"
        Quotes.bForIdxAuth = True
        Quotes.bForExChgAuth = True
        Quotes.bForCommAuth = True
        Quotes.FontName = "Tahoma"
        Quotes.FontSize = 9
        Quotes.BgColor = Color.Black
        Quotes.GridColor = Color.DimGray
        Quotes.UpColor = Color.Lime
        Quotes.DownColor = Color.Red
        Quotes.NoChgColor = Color.Yellow
        Quotes.PrevColor = Color.White
        Quotes.DateTimeColor = Color.Cyan
        Quotes.NormalColor = Color.Silver
        Quotes.HeaderBgColor = Color.Navy
        Quotes.FontHeaderColor = Color.White
        Quotes.FlashColor = Color.Blue
        Form.Controls.Add(Quotes)
        Form.Show()
    End Sub

    ''' <summary>
    ''' LoadControl, then pumps messages until LoadComplete.
    ''' </summary>
    Public Sub Load()
        Quotes.LoadControl()
        ' "LoadComplete  " is what Say records when both Symbol and TypeSymbol are empty or
        ' Nothing, so this waits for that LoadComplete only.
        Pump(Function() Events.Contains("LoadComplete  "))
        Assert.Contains("LoadComplete  ", Events)
    End Sub

    ''' <summary>
    ''' Returns when Done is true or the time is up, without saying which, so callers assert
    ''' afterwards.
    ''' </summary>
    Public Shared Sub Pump(ByVal Done As Func(Of Boolean), Optional ByVal Seconds As Double = 20)
        Dim Started As Date = Now
        Do Until Done() OrElse Now > Started.AddSeconds(Seconds)
            ' DoEvents runs queued posts and invokes; it is the only way completions reach this
            ' thread while the test waits.
            Application.DoEvents()
            Thread.Sleep(10)
        Loop
    End Sub

    ''' <summary>
    ''' Raises a mouse event of the box in front, at the middle of a grid cell.
    ''' </summary>
    Public Sub Mouse(ByVal EventName As String, ByVal Grid As clsGridList.clsGridList, ByVal Row As Integer, ByVal Col As Integer, Optional ByVal Clicks As Integer = 1)
        Dim At As Point = CellPoint(Grid, Row, Col)
        ' EventName must name a non-public instance method of Control that takes one
        ' MouseEventArgs; otherwise GetMethod returns Nothing and the Invoke call throws.
        Dim Method As MethodInfo = GetType(Control).GetMethod(EventName, BindingFlags.NonPublic Or BindingFlags.Instance)
        Method.Invoke(Quotes.PictureBox, {New MouseEventArgs(MouseButtons.Left, Clicks, At.X, At.Y, 0)})
    End Sub

    Public Shared Function CellPoint(ByVal Grid As clsGridList.clsGridList, ByVal Row As Integer, ByVal Col As Integer) As Point
        ' The point is 3 pixels into the column: the widths of the columns before it, plus 3.
        Dim X As Integer = 3
        For c As Integer = 1 To Col - 1
            X += CInt(Grid.ColumnWidth(c))
        Next
        ' Scans down from y = 0 for the first point that OnMouseDown maps to the row, then moves 3
        ' pixels in. As a side effect, this sets the grid's RowSel and ColSel.
        For Y As Integer = 0 To 2000
            If Grid.OnMouseDown(X, Y) AndAlso Grid.RowSel = Row Then Return New Point(X, Y + 3)
        Next
        Throw New ArgumentException("no cell " & Row & "," & Col)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Form.Dispose()
        SynchronizationContext.SetSynchronizationContext(OldContext)
    End Sub

    Private Sub Say(ByVal ParamArray Parts() As Object)
        Events.Add(String.Join(" ", Parts))
    End Sub

    Private Sub Quotes_Activated() Handles Quotes.Activated
        Say("Activated")
    End Sub
    Private Sub Quotes_Drag(ByVal Symbol As String, ByVal Color As Color) Handles Quotes.Drag
        ' Color.Name, such as "Lime", is recorded so entries compare as plain names.
        Say("Drag", Symbol, Color.Name)
    End Sub
    Private Sub Quotes_DoubleClickColumn(ByVal Text As String, ByVal Row As Integer, ByVal Col As Integer) Handles Quotes.DoubleClickColumn
        Say("DoubleClickColumn", Text, Row, Col)
    End Sub
    Private Sub Quotes_SendErrorMsg(ByVal SubName As String, ByVal ErrorMsg As String) Handles Quotes.SendErrorMsg
        ' Only the trimmed SubName is kept; tests match these entries by the "SendErrorMsg"
        ' prefix.
        Say("SendErrorMsg", SubName.Trim())
    End Sub
    Private Sub Quotes_StartGetWs(ByVal Symbol As String, ByVal TypeSymbol As String) Handles Quotes.StartGetWs
        Say("StartGetWs", Symbol, TypeSymbol)
    End Sub
    Private Sub Quotes_LoadComplete(ByVal Symbol As String, ByVal TypeSymbol As String) Handles Quotes.LoadComplete
        Say("LoadComplete", Symbol, TypeSymbol)
    End Sub
    Private Sub Quotes_OpenReference(ByVal Url As String) Handles Quotes.OpenReference
        Say("OpenReference", Url)
    End Sub
    Private Sub Quotes_OpenWith(ByVal Symbol As String) Handles Quotes.OpenWith
        Say("OpenWith", Symbol)
    End Sub
    Private Sub Quotes_MouseOverColumn(ByVal strColumn As String) Handles Quotes.MouseOverColumn
        Say("MouseOverColumn", strColumn)
    End Sub
    Private Sub Quotes_MouseLeaveColumn(ByVal bToolTipActive As Boolean) Handles Quotes.MouseLeaveColumn
        Say("MouseLeaveColumn", bToolTipActive)
    End Sub
End Class
