' The shortest host of wcForeign: a form with the control docked to fill it.
' Example.exe URL KeyAuth [TypeForeign: 0 indices, 1 exchange rates, 2 commodities]
' Each event the control raises goes to standard output; each line of standard input goes to DataIn.
Imports System.Drawing
Imports System.Windows.Forms
Imports prjForeign

''' <summary>
''' Form and control are module fields so the Handles clauses below can wire their events;
''' WithEvents hooks each one up when Main assigns it.
''' </summary>
Public Module Example
    Private WithEvents Host As Form
    Private WithEvents Quotes As wcForeign

    ''' <summary>
    ''' Needs at least two arguments, URL then KeyAuth; with fewer, indexing args throws before any
    ''' window appears. Application.Run blocks until the form closes.
    ''' </summary>
    Public Sub Main(ByVal args() As String)
        Host = New Form With {.Text = "prjForeign", .Size = New Size(1000, 330)}
        Quotes = New wcForeign With {.Dock = DockStyle.Fill}
        Quotes.URL = args(0)
        Quotes.KeyAuth = args(1)
        ' A third argument that is not a whole number makes CInt throw; the number is cast to
        ' ForeignType as given, with no range check.
        If args.Length > 2 Then Quotes.TypeForeign = CType(CInt(args(2)), ForeignType)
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
        Host.Controls.Add(Quotes)
        Application.Run(Host)
    End Sub

    Private Sub Host_Shown(ByVal sender As Object, ByVal e As EventArgs) Handles Host.Shown
        ' LoadControl waits for Shown so the form's handle exists, and the reader starts only
        ' after it, so BeginInvoke in ReadInput has a window to post to.
        Quotes.LoadControl()
        ' A background thread lets the process end when the form closes, even while ReadLine is
        ' blocked.
        Dim Reader As New Threading.Thread(AddressOf ReadInput) With {.IsBackground = True}
        Reader.Start()
    End Sub

    Private Sub ReadInput()
        Do
            ' Nothing marks the end of standard input and ends the thread; an empty line is still
            ' passed on.
            Dim Line As String = Console.ReadLine()
            If Line Is Nothing Then Exit Sub
            ' DataIn runs on the form's thread; BeginInvoke queues lines in order without waiting.
            ' Line is declared inside the loop, so each queued call keeps its own line.
            Host.BeginInvoke(Sub() Quotes.DataIn(Line))
        Loop
    End Sub

    Private Sub Say(ByVal ParamArray Parts() As Object)
        ' Parts are joined by single spaces using each one's ToString, so a Color prints as, for
        ' example, "Color [Lime]".
        Console.WriteLine(String.Join(" ", Parts))
    End Sub

    Private Sub Quotes_Activated() Handles Quotes.Activated
        Say("Activated")
    End Sub
    Private Sub Quotes_Drag(ByVal Symbol As String, ByVal Color As Color) Handles Quotes.Drag
        Say("Drag", Symbol, Color)
    End Sub
    Private Sub Quotes_DoubleClickColumn(ByVal Text As String, ByVal Row As Integer, ByVal Col As Integer) Handles Quotes.DoubleClickColumn
        Say("DoubleClickColumn", Text, Row, Col)
    End Sub
    Private Sub Quotes_SendErrorMsg(ByVal SubName As String, ByVal ErrorMsg As String) Handles Quotes.SendErrorMsg
        Say("SendErrorMsg", SubName, ErrorMsg)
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
End Module
