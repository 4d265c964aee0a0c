' Shows three live quote tables (foreign index, foreign exchange and commodity), each drawn by its
' own clsGridList onto its own PictureBox, with only the box chosen by TypeForeign brought to the
' front. LoadControl builds the header row and column widths, then sends one asynchronous
' web-service request for each authorized table. Each completion handler parses the
' pipe-and-semicolon reply into a clsListOfSymbols, and AddDataToGrid fills and colors the grids
' once no request is outstanding, then sets FlagGetWsComplete and raises LoadComplete. After that,
' DataIn takes broadcast messages, rewrites the changed cells of the matching row, recolors them
' against Prev or zero, and may start a flash on the close cell. Styling properties only store
' their value until bLoaded is set and then reapply it to all three grids, while GetDC recreates
' the Graphics objects that every direct cell redraw uses.
Imports System.Math
Imports System.Web.Services
Imports System.Net
Imports OnlineAsset.Libraries.WebService
Imports OnlineAsset.Libraries.BroadcastMsg


''' <summary>
''' Every piece of state comes in three parallel sets, one per table: grid, symbol list, web
''' service, request flag, Graphics, sample-text array and minimum-width array. Nearly every routine
''' repeats the same steps for each set, so a change to one table's handling usually has to be
''' mirrored in the other two.
''' </summary>
Public Class wcForeign

    ''' <summary>
    ''' Activated is raised at the start of every mouse-down on any of the three boxes, before any
    ''' hit test, so the host learns of the click even before data has loaded.
    ''' </summary>
    Public Event Activated()
    ''' <summary>
    ''' Drag carries the symbol text of a clicked column-1 cell and that cell's current fore color,
    ''' which by then holds the up, down or no-change color set from Chg.
    ''' </summary>
    Public Event Drag(ByVal Symbol As String, ByVal Color As System.Drawing.Color)
    ''' <summary>
    ''' Raised only on a double click in column 6 or 7 of a data row of the visible table; Text is
    ''' the column-1 symbol of that row, and Row and Col are the grid coordinates converted to
    ''' Integer.
    ''' </summary>
    Public Event DoubleClickColumn(ByVal Text As String, ByVal Row As Integer, ByVal Col As Integer)
    ''' <summary>
    ''' Most routines catch their own exceptions and report them here as a routine label plus the
    ''' exception message, instead of letting them reach the caller.
    ''' </summary>
    Public Event SendErrorMsg(ByVal SubName As String, ByVal ErrorMsg As String)
    ''' <summary>
    ''' Raised once for each request that GetWs* actually sends, with an empty symbol and a table
    ''' label of ForeignIndex, ForeignExChange or ForeignCommod.
    ''' </summary>
    Public Event StartGetWs(ByVal Symbol As String, ByVal TypeSymbol As String)
    ''' <summary>
    ''' Raised only from AddDataToGrid, with two empty strings, once the control is loaded and no
    ''' table still waits for its web-service reply.
    ''' </summary>
    Public Event LoadComplete(ByVal Symbol As String, ByVal TypeSymbol As String)
    ''' <summary>
    ''' Carries the column-11 text of the clicked row; the index table trims it first, while the
    ''' other two pass it unchanged.
    ''' </summary>
    Public Event OpenReference(ByVal Url As String)
    ''' <summary>
    ''' Carries the column-1 text of the clicked data row, or an empty string when the header row or
    ''' an "Enter" row is clicked.
    ''' </summary>
    Public Event OpenWith(ByVal Symbol As String)
    ''' <summary>
    ''' Raised for any non-empty, non-numeric cell under the pointer, header names included.
    ''' </summary>
    Public Event MouseOverColumn(ByVal strColumn As String)
    ''' <summary>
    ''' Raised with False whenever a hover ends while ToolTip1 is active.
    ''' </summary>
    Public Event MouseLeaveColumn(ByVal bToolTipActive As Boolean)

    ''' <summary>
    ''' Row 1 of each grid is the header row written by SetHeadTableFormat, and data rows start at 2
    ''' in the order of the matching symbol list. Columns 1 to 11 follow arrColName, and column 0 is
    ''' never written.
    ''' </summary>
    Public WithEvents oGridIndex As clsGridList.clsGridList
    Public WithEvents oGridExChg As clsGridList.clsGridList
    Public WithEvents oGridComm As clsGridList.clsGridList
    ''' <summary>
    ''' Interval in milliseconds given to each flash timer that DataIn creates.
    ''' </summary>
    Dim m_Interval As Integer = 1000
    ''' <summary>
    ''' Set in LoadControl's Finally block. Until then the property setters only store values, and
    ''' the Resize handlers do nothing.
    ''' </summary>
    Private bLoaded As Boolean                              'Variable For Check Form Loaded
    ''' <summary>
    ''' Column widths as percentages of the box width; entries 1 to 11 add up to exactly 100
    ''' (11+8+8+8+8+8+5+6+8+12+18). Entry 0 is 0 and every loop starts at 1, so column 0 never takes
    ''' space.
    ''' </summary>
    Dim arrColWidth() As Double = {0, 11, 8, 8, 8, 8, 8, 5, 6, 8, 12, 18}
    ''' <summary>
    ''' Header texts written into row 1, index-aligned with arrColWidth. Its Length (12) bounds
    ''' every column loop, which runs from 1 to Length - 1 = 11.
    ''' </summary>
    Dim arrColName() As String = {"Head", "Symbol", "Prev", "Open", "High", "Low", "Close", "Chg", "%Chg", "EndOfDay", "Holiday", "Reference"}

    ''' <summary>
    ''' One service proxy per table, so the three asynchronous requests run independently and each
    ''' raises its own ReturnValueCompleted handler. URL, proxy, timeout, keep-alive, SOAP and HTTP
    ''' version setters always write all three.
    ''' </summary>
    Private WithEvents wsIndex As New OnlineAsset.Libraries.WebService.wsRef.Service               'Web Services Foreign Index
    Private WithEvents wsExChg As New OnlineAsset.Libraries.WebService.wsRef.Service               'Web Services Foreign ExChange
    Private WithEvents wsComm As New OnlineAsset.Libraries.WebService.wsRef.Service                'Web Services Foreign Commod

    'for Get Foreign List
    Private FlagGetIndex As Boolean = True
    ''' <summary>
    ''' FlagGetIndex (above), FlagGetExChg and FlagGetComm are True while no request for that table
    ''' is outstanding. GetWs* clears one right after sending, and the matching completion handler
    ''' sets it back in Finally, whatever the outcome. A table that is not authorized never clears
    ''' its flag, so it never holds up AddDataToGrid.
    ''' </summary>
    Private FlagGetExChg As Boolean = True
    Private FlagGetComm As Boolean = True
    ''' <summary>
    ''' False from GetWebService until AddDataToGrid sees all three request flags True after load.
    ''' While False, DataIn ignores every message and the MouseDown handlers skip hit testing.
    ''' </summary>
    Public FlagGetWsComplete As Boolean

    ''' <summary>
    ''' Set by the host. Each one gates both the initial web-service request for its table and the
    ''' matching DataIn branch; the IU branch checks none of them.
    ''' </summary>
    Public bForIdxAuth, bForExChgAuth, bForCommAuth As Boolean
    ''' <summary>
    ''' Graphics for PictureBox1, PictureBox2 and PictureBox3 respectively. GetDC disposes and
    ''' recreates all three together and hands them to the grids, and they are also used to measure
    ''' text in SetMinColumnWidth.
    ''' </summary>
    Dim gDCIndex As Graphics
    Dim gDCExChg As Graphics
    Dim gDCComm As Graphics

    ''' <summary>
    ''' Filled by the web-service completion handlers and read by PaintGrid to build the rows, and
    ''' by GetSymbolName for tooltips. Each completion replaces the list object instead of adding to
    ''' the old one.
    ''' </summary>
    Private oListIndex As clsListOfSymbols
    Private oListExChg As clsListOfSymbols
    Private oListComm As clsListOfSymbols
    ''' <summary>
    ''' Sample text for each column, filled by SetArrTextColWidth. Its measured width in the current
    ''' font becomes the column's minimum width.
    ''' </summary>
    Private arrTextColIndex(0 To 11) As String
    Private arrTextColExChg(0 To 11) As String
    Private arrTextColComm(0 To 11) As String
    ''' <summary>
    ''' Minimum pixel width for each column, from SetMinColumnWidth. ReSizePictureBox never lets a
    ''' column shrink below it.
    ''' </summary>
    Private arrMinWidthIndex(0 To 11) As Double
    Private arrMinWidthExChg(0 To 11) As Double
    Private arrMinWidthComm(0 To 11) As Double
    ''' <summary>
    ''' Read only when the pointer enters column 1; when False, hovering a symbol neither sets a
    ''' tooltip nor changes the cursor.
    ''' </summary>
    Private m_ToolTip As Boolean = True            'ShowToolTip
    Private m_URL As String                        'URL
    Private m_KeyAuth As String                    'KeyAuthentication
    Private m_FontSize As Integer                  'Font Size
    Private m_FontName As String                   'Font Type
    Private m_BgColor As Color                     'Backgound Color
    Private m_GridColor As Color                   'Grid Color
    Private m_UpColor As Color                     'Color Up
    Private m_NoChgColor As Color                  'Color Nochange
    Private m_NormalColor As Color                 'Color Remark
    Private m_DownColor As Color                   'Color Down
    Private m_DateTimeColor As Color               'Color EndOfDay and Time
    Private m_PrevColor As Color                   'Color Prev
    ''' <summary>
    ''' Default table is the commodity one, so PictureBox3 is in front unless the host sets
    ''' TypeForeign before LoadControl.
    ''' </summary>
    Private m_ForeignType As ForeignType = ForeignType.Commod    'TypeForeign
    Private m_Flash As Boolean = True              'Flash
    Private m_FlashColor As Color                  'FlashColor
    Private m_HeaderBgColor As Color               'Header Back Ground Color
    Private m_FontHeaderColor As Color             'Header Font Color

    ''' <summary>
    ''' Removed from incoming FRIDX symbols before they are compared with column 1 of the index
    ''' grid. Replace removes every occurrence, not just a leading one: with prefix "FX_", a message
    ''' symbol "FX_ABC" matches a grid row "ABC".
    ''' </summary>
    Public SymbolPrefixForeignIndex As String = ""
    ''' <summary>
    ''' One parser shared by every DataIn call. DataInMsg loads the text, and the branches then read
    ''' fields from it with GetValue.
    ''' </summary>
    Dim oMsg As New OnlineAsset.Libraries.BroadcastMsg.Message
    ''' <summary>
    ''' Used by NormalizeFormatDate, so dates in web-service replies are read in day-first order
    ''' whatever the machine culture is.
    ''' </summary>
    Public oGlobalCulture As New System.Globalization.CultureInfo("en-GB")

#Region "Event Interface"

    ''' <summary>
    ''' Returns the box for the current TypeForeign, with PictureBox1 as the fallback for any other
    ''' value.
    ''' </summary>
    Public ReadOnly Property PictureBox() As PictureBox	'PictureBox Number 'ForeignIndex.PictureBox1 'ForeignExchange.PictureBox2 'ForeignCommod.PictureBox3
        Get
            If m_ForeignType = ForeignType.ForeignIndex Then
                Return PictureBox1
            ElseIf m_ForeignType = ForeignType.ForeignExchange Then
                Return PictureBox2
            ElseIf m_ForeignType = ForeignType.Commod Then
                Return PictureBox3
            End If
            Return PictureBox1
        End Get
    End Property

    ''' <summary>
    ''' Normal color is used for columns 10 and 11 of every data row. After load, a change repaints
    ''' those cells at once through SetNormalColor; before load, PaintGrid applies it when rows are
    ''' built.
    ''' </summary>
    Public Property NormalColor() As Color      'Chang NormalColor)
        Get
            Return m_NormalColor
        End Get
        Set(ByVal Value As Color)
            ' An equal value returns early, so setting the same color again causes no repaint.
            If m_NormalColor <> Value Then
                m_NormalColor = Value
                If bLoaded = True Then
                    SetNormalColor()
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Read when the pointer enters a symbol cell, so a change takes effect on the next hover
    ''' without any repaint.
    ''' </summary>
    Public Property ToolTip() As Boolean        'Chang ToolTip)
        Get
            Return m_ToolTip
        End Get
        Set(ByVal Value As Boolean)
            m_ToolTip = Value
        End Set
    End Property

    ''' <summary>
    ''' Read only when DataIn builds a new clsFlash, so a flash already running keeps the color it
    ''' was given.
    ''' </summary>
    Public Property FlashColor() As Color       'Chang FlashColor)
        Get
            Return m_FlashColor
        End Get
        Set(ByVal Value As Color)
            If m_FlashColor <> Value Then
                m_FlashColor = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Checked in DataIn before any flash timer is created; turning it off stops new flashes but
    ''' leaves running timers alone.
    ''' </summary>
    Public Property Flash() As Boolean
        Get
            Return m_Flash
        End Get
        Set(ByVal Value As Boolean)
            If m_Flash <> Value Then
                m_Flash = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Only the z-order changes: all three grids keep receiving data and keep their rows, and the
    ''' chosen box is brought to the front while the other two are sent back. DataIn flashes and
    ''' hover effects follow this value.
    ''' </summary>
    Public Property TypeForeign() As ForeignType       'ForeignType {ForeignIndex,ForeignExchange,ForeignCommod}
        Get
            Return m_ForeignType
        End Get
        Set(ByVal Value As ForeignType)
            ' Before load, only the field is stored; LoadControl applies the same z-order later.
            If Value <> m_ForeignType Then
                m_ForeignType = Value
                If bLoaded = True Then
                    Select Case m_ForeignType
                        Case ForeignType.ForeignIndex
                            PictureBox3.SendToBack()
                            PictureBox2.SendToBack()
                            PictureBox1.BringToFront()
                            PictureBox1.Refresh()
                            PictureBox2.Refresh()
                            PictureBox3.Refresh()
                        Case ForeignType.ForeignExchange
                            PictureBox3.SendToBack()
                            PictureBox2.BringToFront()
                            PictureBox1.SendToBack()
                            PictureBox1.Refresh()
                            PictureBox2.Refresh()
                            PictureBox3.Refresh()
                        Case ForeignType.Commod
                            PictureBox3.BringToFront()
                            PictureBox2.SendToBack()
                            PictureBox1.SendToBack()
                            PictureBox1.Refresh()
                            PictureBox2.Refresh()
                            PictureBox3.Refresh()
                    End Select
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Writes the same endpoint into all three proxies, so it must be set before LoadControl sends
    ''' the requests.
    ''' </summary>
    Public Property URL() As String         'Web service URL
        Get
            Return m_URL
        End Get
        Set(ByVal Value As String)
            m_URL = Value
            wsIndex.Url = m_URL
            wsExChg.Url = m_URL
            wsComm.Url = m_URL
        End Set
    End Property

    ''' <summary>
    ''' Write-only; the value is passed on to the three proxies and not kept in this control.
    ''' </summary>
    Public WriteOnly Property SetIProxy() As Net.WebProxy 'WebProxy Object
        Set(ByVal value As Net.WebProxy)
            wsIndex.Proxy = value
            wsExChg.Proxy = value
            wsComm.Proxy = value
        End Set
    End Property

    ''' <summary>
    ''' Write-only; the same timeout goes to all three proxies.
    ''' </summary>
    Public WriteOnly Property SetMyTimeOut() As Integer
        Set(ByVal value As Integer)
            wsIndex.Timeout = value
            wsExChg.Timeout = value
            wsComm.Timeout = value
        End Set
    End Property

    ''' <summary>
    ''' Write-only; forwarded to the MyKeepAlive member of each of the three proxies.
    ''' </summary>
    Public WriteOnly Property SetMyKeepAlive() As Boolean 'MyKeepAlive:True,False
        Set(ByVal value As Boolean)
            wsIndex.MyKeepAlive = value
            wsExChg.MyKeepAlive = value
            wsComm.MyKeepAlive = value
        End Set
    End Property

    ''' <summary>
    ''' Write-only; forwarded to the SoapVersion of each of the three proxies.
    ''' </summary>
    Public WriteOnly Property SetMySoapVersion() As System.Web.Services.Protocols.SoapProtocolVersion  ' = Web.Services.Protocols.SoapProtocolVersion.Default
        Set(ByVal value As System.Web.Services.Protocols.SoapProtocolVersion)
            wsIndex.SoapVersion = value
            wsExChg.SoapVersion = value
            wsComm.SoapVersion = value
        End Set
    End Property

    ''' <summary>
    ''' Write-only; forwarded to the MyHttpVersion member of each of the three proxies.
    ''' </summary>
    Public WriteOnly Property SetMyHttpVersion() As System.Version          ' = HttpVersion.Version11
        Set(ByVal value As System.Version)
            wsIndex.MyHttpVersion = value
            wsExChg.MyHttpVersion = value
            wsComm.MyHttpVersion = value
        End Set
    End Property

    ''' <summary>
    ''' Passed as the first argument of every ReturnValueAsync call, so it has to be in place before
    ''' LoadControl sends the requests.
    ''' </summary>
    Public Property KeyAuth() As String
        Get
            Return m_KeyAuth
        End Get
        Set(ByVal Value As String)
            m_KeyAuth = Value
        End Set
    End Property

    ''' <summary>
    ''' A new size changes text widths, so after load the minimum widths are measured again before
    ''' the columns are resized.
    ''' </summary>
    Public Property FontSize() As Integer       'Chang FontSize
        Get
            Return m_FontSize
        End Get
        Set(ByVal Value As Integer)
            If Value <> m_FontSize Then
                m_FontSize = Value
                ' Order matters: SetMinColumnWidth builds its Font from m_FontName and m_FontSize,
                ' and ReSizePictureBox needs the new minimums it writes.
                If bLoaded = True Then
                    SetFontSize()
                    SetMinColumnWidth()
                    ReSizePictureBox()
                    PictureBox1.Refresh()
                    PictureBox2.Refresh()
                    PictureBox3.Refresh()
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Same sequence as FontSize: the grids take the new font first, then widths are measured again
    ''' and the columns resized.
    ''' </summary>
    Public Property FontName() As String        'Chang FontName
        Get
            Return m_FontName
        End Get
        Set(ByVal Value As String)
            If Value <> m_FontName Then
                m_FontName = Value
                If bLoaded = True Then
                    SetFontName()
                    SetMinColumnWidth()
                    ReSizePictureBox()
                    PictureBox1.Refresh()
                    PictureBox2.Refresh()
                    PictureBox3.Refresh()
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' After load, the control, the three boxes, the three grids and every column-6 cell all take
    ''' the new background color.
    ''' </summary>
    Public Property BgColor() As Color          'Chang BgColor
        Get
            Return m_BgColor
        End Get
        Set(ByVal Value As Color)
            If Value <> m_BgColor Then
                m_BgColor = Value
                If bLoaded = True Then
                    SetBgcolor()
                    PictureBox1.Refresh()
                    PictureBox2.Refresh()
                    PictureBox3.Refresh()
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Always turns grid borders on, in the new color, for all three grids.
    ''' </summary>
    Public Property GridColor() As Color        'Chang GridColor
        Get
            Return m_GridColor
        End Get
        Set(ByVal Value As Color)
            If Value <> m_GridColor Then
                m_GridColor = Value
                If bLoaded = True Then
                    SetGridColor()
                    PictureBox1.Refresh()
                    PictureBox2.Refresh()
                    PictureBox3.Refresh()
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Up, no-change and down colors are only read when cells are recolored, so after load every
    ''' data row of all three grids is recolored; only cells whose color actually changes get
    ''' redrawn.
    ''' </summary>
    Public Property UpColor() As Color          'Chang UpColor
        Get
            Return m_UpColor
        End Get
        Set(ByVal Value As Color)
            If Value <> m_UpColor Then
                m_UpColor = Value
                If bLoaded = True Then
                    RefreshFontColorIndex()
                    RefreshFontColorExchange()
                    RefreshFontColorCommod()
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Also the color used for any Open, High, Low or Close cell that holds zero.
    ''' </summary>
    Public Property NoChgColor() As Color       'Chang NoChgColor
        Get
            Return m_NoChgColor
        End Get
        Set(ByVal Value As Color)
            If Value <> m_NoChgColor Then
                m_NoChgColor = Value
                If bLoaded = True Then
                    RefreshFontColorIndex()
                    RefreshFontColorExchange()
                    RefreshFontColorCommod()
                End If
            End If
        End Set
    End Property

    Public Property DownColor() As Color        'Chang DownColor
        Get
            Return m_DownColor
        End Get
        Set(ByVal Value As Color)
            If Value <> m_DownColor Then
                m_DownColor = Value
                If bLoaded = True Then
                    RefreshFontColorIndex()
                    RefreshFontColorExchange()
                    RefreshFontColorCommod()
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Applies to column 9, which holds the time from broadcasts or the date from the web-service
    ''' reply.
    ''' </summary>
    Public Property DateTimeColor() As Color    'Chang DateTimeColor
        Get
            Return m_DateTimeColor
        End Get
        Set(ByVal Value As Color)
            If Value <> m_DateTimeColor Then
                m_DateTimeColor = Value
                If bLoaded = True Then
                    SetDateTimeColor()
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Applies to column 2 (Prev) only.
    ''' </summary>
    Public Property PrevColor() As Color        'Chang PrevColor
        Get
            Return m_PrevColor
        End Get
        Set(ByVal value As Color)
            If value <> m_PrevColor Then
                m_PrevColor = value
                If bLoaded = True Then
                    SetPrevColor()
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Header colors live in row 1 of each grid; after load, the change is written there and all
    ''' boxes repaint.
    ''' </summary>
    Public Property HeaderBgColor() As Color
        Get
            Return m_HeaderBgColor
        End Get
        Set(ByVal value As Color)
            If m_HeaderBgColor <> value Then
                m_HeaderBgColor = value
                If bLoaded = True Then
                    SetHeaderBgColor()
                    PictureBox1.Refresh()
                    PictureBox2.Refresh()
                    PictureBox3.Refresh()
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Header text color for row 1; after load, it is written there and all three boxes repaint.
    ''' </summary>
    Public Property FontHeaderColor() As Color
        Get
            Return m_FontHeaderColor
        End Get
        Set(ByVal value As Color)
            If m_FontHeaderColor <> value Then
                m_FontHeaderColor = value
                If bLoaded = True Then
                    SetFontHeaderColor()
                    PictureBox1.Refresh()
                    PictureBox2.Refresh()
                    PictureBox3.Refresh()
                End If
            End If
        End Set
    End Property

#End Region


#Region "Private Sub Not Event"

    ''' <summary>
    ''' Each column width is Round(percent × box width / 100), and never less than the measured
    ''' minimum. For example, column 1 (11%) in an 800-pixel box gives 88 pixels, and if "FOREIGN"
    ''' measured 95 pixels, the column gets 95. Each grid uses the width of its own box.
    ''' </summary>
    Private Sub ReSizePictureBox()
        Dim intcol As Double
        Dim WidthIdx, WidthExChg, WidthComm As Double
        Try
            For intcol = 1 To arrColName.Length - 1
                WidthComm = Round(arrColWidth(intcol) * PictureBox3.Width / 100)
                WidthIdx = Round(arrColWidth(intcol) * PictureBox1.Width / 100)
                WidthExChg = Round(arrColWidth(intcol) * PictureBox2.Width / 100)
                If WidthIdx < arrMinWidthIndex(intcol) Then WidthIdx = arrMinWidthIndex(intcol)
                If WidthComm < arrMinWidthComm(intcol) Then WidthComm = arrMinWidthComm(intcol)
                If WidthExChg < arrMinWidthExChg(intcol) Then WidthExChg = arrMinWidthExChg(intcol)
                oGridIndex.ColumnWidth(intcol) = WidthIdx
                oGridExChg.ColumnWidth(intcol) = WidthExChg
                oGridComm.ColumnWidth(intcol) = WidthComm
            Next
        Catch ex As Exception
            RaiseEvent SendErrorMsg("Sub ReSizePictureBox ", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Entry point for broadcast messages. Only FRIDX, FOREX, COMMOD and IU are handled. The first
    ''' row whose column-1 symbol matches is updated cell by cell, its close cell may flash, and its
    ''' colors are set again: column 1 and Chg by the sign of Chg, %Chg by its own sign, and Open to
    ''' Close against Prev.
    ''' </summary>
    Public Sub DataIn(ByVal Text As String)
        Dim iRow, intCol As Integer
        Dim DoubleVal As Double
        Dim DoubleCompValue As Double
        Dim KeyColor As System.Drawing.Color
        Dim SymbolInGrid As String
        Dim ArrValue As String
        Dim Symbol As clsSymbol
        Dim oChkSym As String
        Try
            ' Empty text and messages that arrive before the initial load finishes are dropped,
            ' not queued.
            If Text = "" Then Exit Sub
            'Check Complete To GetWebservice
            If Not FlagGetWsComplete Then Exit Sub

            ' Fresh Graphics objects are taken before any cell is drawn directly.
            GetDC()
            Symbol = New clsSymbol

            oMsg.DataInMsg(Text)
            ' Any other message type, or a handled type whose table is not authorized, falls
            ' through without touching a grid.
            If oMsg.MsgType <> "FRIDX" AndAlso oMsg.MsgType <> "FOREX" AndAlso oMsg.MsgType <> "COMMOD" AndAlso oMsg.MsgType <> "IU" Then Exit Sub

            'หุ้นต่างประเทศ Foreign Index
            If oMsg.MsgType = "FRIDX" AndAlso bForIdxAuth Then
                ' Rows are scanned from 2, so the header row in row 1 can never match.
                oChkSym = oMsg.GetValue(QuoteField.Symbol)
                For iRow = 2 To oGridIndex.Rows
                    SymbolInGrid = Trim(oGridIndex.TextMatrix(iRow, 1))
                    ArrValue = ""
                    ' Grid text is trimmed but matched case-sensitively; only the index table
                    ' strips SymbolPrefixForeignIndex from the incoming symbol.
                    If SymbolInGrid = Replace(oChkSym, SymbolPrefixForeignIndex, "") Then
                        With Symbol
                            'รับข้อมูล Symbol Foreign Index ห้ามเอา Symbol ไปผูกกับ Symbol จาก ข่าว (IU)
                            .Symbol = oMsg.GetValue(QuoteField.Symbol)
                            ' ChkVal turns an empty or non-numeric field into "0", so the CDbl
                            ' calls below always get a number.
                            .Prev = ChkVal(oMsg.GetValue(QuoteField.Prev)) 'บอก %Chg ไม่ได้
                            .Open = ChkVal(oMsg.GetValue(QuoteField.Open))
                            .High = ChkVal(oMsg.GetValue(QuoteField.High))
                            .Low = ChkVal(oMsg.GetValue(QuoteField.Low))
                            .Close = ChkVal(oMsg.GetValue(QuoteField.Close))
                            .Chg = ChkVal(oMsg.GetValue(QuoteField.Change))
                            .PChg = ChkVal(oMsg.GetValue(QuoteField.PercentChange))
                            .Time = oMsg.GetValue(QuoteField.Time)
                            ' Times that CDate cannot parse fall back to
                            ' FormatDateForDateTimeServer, which keeps the part after the first
                            ' space.
                            Try
                                .Time = Format(CDate(.Time), "HH:mm:ss")
                            Catch ex As Exception
                                .Time = FormatDateForDateTimeServer(.Time, "HH:mm:ss")
                            End Try

                            ' Index values are written with two decimals; RefreshTextMatrixIndex
                            ' redraws only the cells whose rounded value changed.
                            Call RefreshTextMatrixIndex(iRow, 2, CDbl(.Prev).ToString("#,##0.00"))
                            Call RefreshTextMatrixIndex(iRow, 3, CDbl(.Open).ToString("#,##0.00"))
                            Call RefreshTextMatrixIndex(iRow, 4, CDbl(.High).ToString("#,##0.00"))
                            Call RefreshTextMatrixIndex(iRow, 5, CDbl(.Low).ToString("#,##0.00"))

                            ' Both values go through a two-decimal string and back into a Double,
                            ' so the flash test compares rounded prices: an old close of 1,234.501
                            ' and a new one of 1,234.499 both become 1234.50 and do not flash.
                            DoubleVal = CDbl(ChkVal(oMsg.GetValue(QuoteField.Close))) : DoubleVal = DoubleVal.ToString("#,##0.00")
                            ' Reads the close that is still shown, so this check has to come
                            ' before column 6 is overwritten below.
                            DoubleCompValue = CDbl(ChkVal(oGridIndex.TextMatrix(iRow, 6))) : DoubleCompValue = DoubleCompValue.ToString("#,##0.00")
                            ' A flash starts only when the rounded close changed, flashing is on,
                            ' and the index table is the one in front.
                            If DoubleCompValue <> DoubleVal AndAlso m_Flash AndAlso m_ForeignType = ForeignType.ForeignIndex Then
                                GetDC()
                                ' The timer and clsFlash are locals. Only the Elapsed handler
                                ' links the clsFlash to the timer, which fires every m_Interval
                                ' (1000 ms), and nothing here stops it.
                                Dim mytimer = New Timers.Timer
                                Dim FlashIdx As New clsFlash(oGridIndex, iRow, 6, m_BgColor, gDCIndex, m_FlashColor)
                                mytimer.Enabled = True
                                mytimer.Interval = m_Interval
                                AddHandler mytimer.Elapsed, AddressOf FlashIdx.ActiveFlash
                            End If
                            ' Written only after the flash check, which needed the old close.
                            Call RefreshTextMatrixIndex(iRow, 6, CDbl(.Close).ToString("#,##0.00"))

                            Call RefreshTextMatrixIndex(iRow, 7, CDbl(.Chg).ToString("#,##0.00"))
                            Call RefreshTextMatrixIndex(iRow, 8, CDbl(.PChg).ToString("#,##0.00"))
                            '9 เวลา
                            Call RefreshTextMatrixIndex(iRow, 9, .Time)

                            ' Chg is compared with zero: for example, Chg -1.25 gives the down
                            ' color for both the symbol and the Chg cell, and 0 gives the
                            ' no-change color.
                            ArrValue = .Chg : KeyColor = GetCompareColor(CDbl(0).ToString("#,##0.00"), CDbl(ArrValue).ToString("#,##0.00"))
                            RefreshFontColorIndex(iRow, 1, KeyColor)
                            RefreshFontColorIndex(iRow, 7, KeyColor)

                            ' %Chg takes its color from the sign of PChg rather than Chg, unlike
                            ' the recolor routines that color column 8 from Chg.
                            ArrValue = .PChg : KeyColor = GetCompareColor(CDbl(0).ToString("#,##0.00"), CDbl(ArrValue).ToString("#,##0.00"))
                            RefreshFontColorIndex(iRow, 8, KeyColor)

                            ' Open, High, Low and Close are each compared with Prev; a cell
                            ' showing zero gets the no-change color. For example, with Prev
                            ' 100.00, High 101.50 is up and Low 99.80 is down.
                            For intCol = 3 To 6
                                DoubleCompValue = .Prev
                                ArrValue = oGridIndex.TextMatrix(iRow, intCol)
                                If CDbl(ArrValue) = 0 Then
                                    KeyColor = NoChgColor
                                Else
                                    KeyColor = GetCompareColor(DoubleCompValue.ToString("#,##0.00"), CDbl(ArrValue).ToString("#,##0.00"))
                                End If
                                RefreshFontColorIndex(iRow, intCol, KeyColor)
                            Next
                        End With
                        ' Only the first matching row is updated.
                        Exit Sub
                    End If
                Next
                Exit Sub
                'หุ้น Foreign Change
            ElseIf oMsg.MsgType = "FOREX" AndAlso bForExChgAuth Then
                oChkSym = oMsg.GetValue(QuoteField.Symbol)
                For iRow = 2 To oGridExChg.Rows
                    SymbolInGrid = Trim(oGridExChg.TextMatrix(iRow, 1))
                    ArrValue = ""
                    ' No prefix is removed here. Column 1 holds the symbol with a leading space
                    ' added by PaintGrid, and the Trim above removes it before the comparison.
                    If SymbolInGrid = oChkSym Then
                        With Symbol
                            'รับข้อมูล Symbol Foreign Change ห้ามเอา Symbol ไปผูกกับ Symbol จาก ข่าว (IU)
                            .Symbol = oMsg.GetValue(QuoteField.Symbol)
                            .Prev = ChkVal(oMsg.GetValue(QuoteField.Prev))
                            .Open = ChkVal(oMsg.GetValue(QuoteField.Open))
                            .High = ChkVal(oMsg.GetValue(QuoteField.High))
                            .Low = ChkVal(oMsg.GetValue(QuoteField.Low))
                            .Close = ChkVal(oMsg.GetValue(QuoteField.Close))
                            .Chg = ChkVal(oMsg.GetValue(QuoteField.Change))
                            .PChg = ChkVal(oMsg.GetValue(QuoteField.PercentChange))
                            .Time = oMsg.GetValue(QuoteField.Time)

                            Try
                                .Time = Format(CDate(.Time), "HH:mm:ss")
                            Catch ex As Exception
                                .Time = FormatDateForDateTimeServer(.Time, "HH:mm:ss")
                            End Try

                            Call RefreshTextMatrixExchange(iRow, 2, CDbl(.Prev).ToString("#,##0.0000"))
                            Call RefreshTextMatrixExchange(iRow, 3, CDbl(.Open).ToString("#,##0.0000"))
                            Call RefreshTextMatrixExchange(iRow, 4, CDbl(.High).ToString("#,##0.0000"))
                            Call RefreshTextMatrixExchange(iRow, 5, CDbl(.Low).ToString("#,##0.0000"))
                            ' Rounding to four decimals means a change of 0.00004 or less in the
                            ' close can round away and start no flash.
                            DoubleVal = CDbl(ChkVal(oMsg.GetValue(QuoteField.Close))) : DoubleVal = DoubleVal.ToString("#,##0.0000")
                            DoubleCompValue = CDbl(ChkVal(oGridExChg.TextMatrix(iRow, 6))) : DoubleCompValue = DoubleCompValue.ToString("#,##0.0000")
                            ' A flash starts only when the exchange table is the one in front.
                            If DoubleCompValue <> DoubleVal AndAlso m_Flash AndAlso m_ForeignType = ForeignType.ForeignExchange Then
                                GetDC()
                                Dim mytimer = New Timers.Timer
                                Dim FlashExChg As New clsFlash(oGridExChg, iRow, 6, m_BgColor, gDCExChg, m_FlashColor)
                                mytimer.Enabled = True
                                mytimer.Interval = m_Interval
                                AddHandler mytimer.Elapsed, AddressOf FlashExChg.ActiveFlash
                            End If
                            Call RefreshTextMatrixExchange(iRow, 6, CDbl(.Close).ToString("#,##0.0000"))
                            Call RefreshTextMatrixExchange(iRow, 7, CDbl(.Chg).ToString("#,##0.0000"))
                            Call RefreshTextMatrixExchange(iRow, 8, CDbl(.PChg).ToString("#,##0.0000"))
                            '9 เวลา
                            Call RefreshTextMatrixExchange(iRow, 9, .Time)

                            ArrValue = .Chg : KeyColor = GetCompareColor(CDbl(0).ToString("#,##0.0000"), CDbl(ArrValue).ToString("#,##0.0000"))
                            RefreshFontColorExchange(iRow, 1, KeyColor)
                            RefreshFontColorExchange(iRow, 7, KeyColor)

                            ArrValue = .PChg : KeyColor = GetCompareColor(CDbl(0).ToString("#,##0.0000"), CDbl(ArrValue).ToString("#,##0.0000"))
                            RefreshFontColorExchange(iRow, 8, KeyColor)

                            For intCol = 3 To 6
                                DoubleCompValue = .Prev
                                ArrValue = oGridExChg.TextMatrix(iRow, intCol)
                                If CDbl(ArrValue) = 0 Then
                                    KeyColor = NoChgColor
                                Else
                                    KeyColor = GetCompareColor(DoubleCompValue.ToString("#,##0.0000"), CDbl(ArrValue).ToString("#,##0.0000"))
                                End If
                                RefreshFontColorExchange(iRow, intCol, KeyColor)
                            Next
                        End With
                        Exit Sub
                    End If
                Next
                Exit Sub
                'หุ้น Commod
            ElseIf oMsg.MsgType = "COMMOD" AndAlso bForCommAuth Then
                oChkSym = oMsg.GetValue(QuoteField.Symbol)
                For iRow = 2 To oGridComm.Rows
                    SymbolInGrid = Trim(oGridComm.TextMatrix(iRow, 1))
                    ArrValue = ""
                    ' Exact, case-sensitive match with no prefix removal.
                    If SymbolInGrid = oChkSym Then
                        With Symbol
                            'รับข้อมูล Symbol Foreign COMMOD ห้ามเอา Symbol ไปผูกกับ Symbol จาก ข่าว (IU)
                            .Symbol = oMsg.GetValue(QuoteField.Symbol)
                            .Prev = ChkVal(oMsg.GetValue(QuoteField.Prev))
                            .Open = ChkVal(oMsg.GetValue(QuoteField.Open))
                            .High = ChkVal(oMsg.GetValue(QuoteField.High))
                            .Low = ChkVal(oMsg.GetValue(QuoteField.Low))
                            .Close = ChkVal(oMsg.GetValue(QuoteField.Close))
                            .Chg = ChkVal(oMsg.GetValue(QuoteField.Change))
                            .PChg = ChkVal(oMsg.GetValue(QuoteField.PercentChange))
                            .Time = oMsg.GetValue(QuoteField.Time)
                            Try
                                .Time = Format(CDate(.Time), "HH:mm:ss")
                            Catch ex As Exception
                                .Time = FormatDateForDateTimeServer(.Time, "HH:mm:ss")
                            End Try

                            Call RefreshTextMatrixCommod(iRow, 2, CDbl(.Prev).ToString("#,##0.00"))
                            Call RefreshTextMatrixCommod(iRow, 3, CDbl(.Open).ToString("#,##0.00"))
                            Call RefreshTextMatrixCommod(iRow, 4, CDbl(.High).ToString("#,##0.00"))
                            Call RefreshTextMatrixCommod(iRow, 5, CDbl(.Low).ToString("#,##0.00"))

                            DoubleVal = CDbl(ChkVal(oMsg.GetValue(QuoteField.Close))) : DoubleVal = DoubleVal.ToString("#,##0.00")
                            DoubleCompValue = CDbl(ChkVal(oGridComm.TextMatrix(iRow, 6))) : DoubleCompValue = DoubleCompValue.ToString("#,##0.00")
                            ' The commodity box must be in front for a flash to start.
                            If DoubleCompValue <> DoubleVal AndAlso m_Flash AndAlso m_ForeignType = ForeignType.Commod Then
                                GetDC()
                                Dim mytimer = New Timers.Timer
                                Dim FlashComm As New clsFlash(oGridComm, iRow, 6, m_BgColor, gDCComm, m_FlashColor)
                                mytimer.Enabled = True
                                mytimer.Interval = m_Interval
                                AddHandler mytimer.Elapsed, AddressOf FlashComm.ActiveFlash
                            End If
                            Call RefreshTextMatrixCommod(iRow, 6, CDbl(.Close).ToString("#,##0.00"))

                            Call RefreshTextMatrixCommod(iRow, 7, CDbl(.Chg).ToString("#,##0.00"))
                            Call RefreshTextMatrixCommod(iRow, 8, CDbl(.PChg).ToString("#,##0.00"))
                            '9 เวลา
                            Call RefreshTextMatrixCommod(iRow, 9, .Time)

                            ArrValue = .Chg : KeyColor = GetCompareColor(CDbl(0).ToString("#,##0.00"), CDbl(ArrValue).ToString("#,##0.00"))
                            RefreshFontColorCommod(iRow, 1, KeyColor)
                            RefreshFontColorCommod(iRow, 7, KeyColor)

                            ArrValue = .PChg : KeyColor = GetCompareColor(CDbl(0).ToString("#,##0.00"), CDbl(ArrValue).ToString("#,##0.00"))
                            RefreshFontColorCommod(iRow, 8, KeyColor)

                            For intCol = 3 To 6
                                DoubleCompValue = .Prev
                                ArrValue = oGridComm.TextMatrix(iRow, intCol)
                                If CDbl(ArrValue) = 0 Then
                                    KeyColor = NoChgColor
                                Else
                                    KeyColor = GetCompareColor(DoubleCompValue.ToString("#,##0.00"), CDbl(ArrValue).ToString("#,##0.00"))
                                End If
                                RefreshFontColorCommod(iRow, intCol, KeyColor)
                            Next
                        End With
                        Exit Sub
                    End If
                Next
                Exit Sub
            ElseIf oMsg.MsgType = "IU" Then
                oChkSym = "SET"
                'หุ้น Index SET
                For iRow = 2 To oGridIndex.Rows
                    SymbolInGrid = Trim(oGridIndex.TextMatrix(iRow, 1))
                    ArrValue = "0"
                    Dim arrText(), arrFields() As String
                    Dim Open_IU As Double = 0
                    ' Read for every row scanned, but only used for the row that matches.
                    Open_IU = ChkVal(oMsg.GetValue(Message.SET_IU.Open))
                    ' Blank symbol cells never match.
                    If Trim(SymbolInGrid) <> "" AndAlso Trim(SymbolInGrid.ToLower) = Trim(oChkSym.ToLower) Then
                        With Symbol
                            .Symbol = oChkSym
                            .Close = ChkVal(oMsg.GetValue(Message.SET_IU.Close))
                            .Chg = ChkVal(oMsg.GetValue(Message.SET_IU.Chg))
                            ' The message carries no Prev, so it is derived: Close 1,500.25 with
                            ' Chg 12.50 gives Prev 1,487.75.
                            .Prev = .Close - .Chg
                            .Open = ChkVal(oGridIndex.TextMatrix(iRow, 3))
                            ' A zero Open in the message forces Open to 0. Otherwise the Open
                            ' already in the grid is kept, and if it is still zero, the current
                            ' Close becomes the Open.
                            If Open_IU <> 0 Then
                                If CDbl(.Open) = 0 Then
                                    .Open = .Close
                                End If
                            Else
                                .Open = 0
                            End If
                            ' The second comma-separated part of the raw text is split on ";" only
                            ' to count its fields; text without a comma makes arrText(1) throw,
                            ' and the outer Catch reports it.
                            arrText = Split(Text, ",")
                            arrFields = Split(arrText(1), ";")
                            ' With 17 fields or fewer, High and Low follow the grid and are
                            ' widened by Close: grid High 1,505, Low 1,490 and Close 1,510 give
                            ' High 1,510 with Low unchanged. A Low of zero or less is replaced by
                            ' Close.
                            If arrFields.Length <= 17 Then
                                If Open_IU <> 0 Then
                                    .High = ChkVal(oGridIndex.TextMatrix(iRow, 4))
                                    If CDbl(.Close) >= CDbl(.High) Then
                                        .High = .Close
                                    End If
                                    .Low = ChkVal(oGridIndex.TextMatrix(iRow, 5))
                                    If CDbl(.Close) <= CDbl(.Low) OrElse CDbl(.Low) <= 0 Then
                                        .Low = .Close
                                    End If
                                Else
                                    .High = 0
                                    .Low = 0
                                End If
                            Else
                                ' With more than 17 fields, the Low and High columns show
                                ' Total_Value and Total_Volume from the message instead of prices.
                                .Low = ChkVal(oMsg.GetValue(Message.SET_IU.Total_Value))
                                .High = ChkVal(oMsg.GetValue(Message.SET_IU.Total_Volume))
                            End If

                            .PChg = ChkVal(oMsg.GetValue(Message.SET_IU.PChg))
                            .Time = oMsg.GetValue(Message.SET_IU.Time)
                            Try
                                .Time = Format(CDate(.Time), "HH:mm:ss")
                            Catch ex As Exception
                                .Time = FormatDateForDateTimeServer(.Time, "HH:mm:ss")
                            End Try

                            Call RefreshTextMatrixIndex(iRow, 2, CDbl(.Prev).ToString("#,##0.00"))
                            Call RefreshTextMatrixIndex(iRow, 3, CDbl(.Open).ToString("#,##0.00"))
                            Call RefreshTextMatrixIndex(iRow, 4, CDbl(.High).ToString("#,##0.00"))
                            Call RefreshTextMatrixIndex(iRow, 5, CDbl(.Low).ToString("#,##0.00"))

                            ' Unlike the other branches, the new close comes from the Symbol
                            ' already built rather than from the message again.
                            DoubleVal = CDbl(.Close) : DoubleVal = DoubleVal.ToString("#,##0.00")
                            DoubleCompValue = CDbl(ChkVal(oGridIndex.TextMatrix(iRow, 6))) : DoubleCompValue = DoubleCompValue.ToString("#,##0.00")
                            ' A flash starts only when the index table is in front, since the SET
                            ' row lives in the index grid.
                            If DoubleCompValue <> DoubleVal AndAlso m_Flash AndAlso m_ForeignType = ForeignType.ForeignIndex Then
                                GetDC()
                                Dim mytimer = New Timers.Timer
                                Dim FlashIdx As New clsFlash(oGridIndex, iRow, 6, m_BgColor, gDCIndex, m_FlashColor)
                                mytimer.Enabled = True
                                mytimer.Interval = m_Interval
                                AddHandler mytimer.Elapsed, AddressOf FlashIdx.ActiveFlash

                            End If
                            Call RefreshTextMatrixIndex(iRow, 6, CDbl(.Close).ToString("#,##0.00"))

                            Call RefreshTextMatrixIndex(iRow, 7, CDbl(.Chg).ToString("#,##0.00"))
                            Call RefreshTextMatrixIndex(iRow, 8, CDbl(.PChg).ToString("#,##0.00"))
                            '9 เวลา
                            Call RefreshTextMatrixIndex(iRow, 9, .Time)

                            ArrValue = .Chg : KeyColor = GetCompareColor(CDbl(0).ToString("#,##0.00"), CDbl(ArrValue).ToString("#,##0.00"))
                            RefreshFontColorIndex(iRow, 1, KeyColor)
                            RefreshFontColorIndex(iRow, 7, KeyColor)

                            ArrValue = .PChg : KeyColor = GetCompareColor(CDbl(0).ToString("#,##0.00"), CDbl(ArrValue).ToString("#,##0.00"))
                            RefreshFontColorIndex(iRow, 8, KeyColor)

                            For intCol = 3 To 6
                                DoubleCompValue = .Prev
                                ArrValue = oGridIndex.TextMatrix(iRow, intCol)
                                ' A non-numeric cell skips the zero test and goes straight to the
                                ' comparison with Prev.
                                If IsNumeric(ArrValue) Then
                                    If CDbl(ArrValue) = 0 Then
                                        KeyColor = NoChgColor
                                    Else
                                        KeyColor = GetCompareColor(DoubleCompValue.ToString("#,##0.00"), CDbl(ArrValue).ToString("#,##0.00"))
                                    End If
                                Else
                                    KeyColor = GetCompareColor(DoubleCompValue.ToString("#,##0.00"), CDbl(ArrValue).ToString("#,##0.00"))
                                End If
                                RefreshFontColorIndex(iRow, intCol, KeyColor)
                            Next
                        End With
                        ' Leaves the row loop after the first SET row; nothing follows the loop,
                        ' so the effect is the same as Exit Sub.
                        Exit For
                    End If
                Next
            End If

        Catch ex As Exception
            ' Any failure in any branch, including a CDbl on text that is not a number, ends the
            ' whole update here with cells written so far left in place.
            RaiseEvent SendErrorMsg("Sub DataIn ", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the second space-separated token of the text: "Mon 10:15:30" gives "10:15:30". Text
    ''' without a space, or an empty string, comes back unchanged, and only the first token after
    ''' the first space is kept.
    ''' </summary>
    Public Function FormatDateForDateTimeServer(ByVal strTempDate As String, ByVal strFormat As String) As String
        Dim StrChkTime As String = ""
        Dim arrTemp() As String = Nothing
        Try
            StrChkTime = strTempDate
            If strTempDate <> "" Then
                If InStr(strTempDate, " ", CompareMethod.Text) > 0 Then
                    arrTemp = Split(strTempDate, " ", , CompareMethod.Text)
                    If arrTemp.Length >= 2 Then
                        StrChkTime = arrTemp(1).Trim
                    End If
                End If
            End If
        Catch ex As Exception
            RaiseEvent SendErrorMsg("Function FormatDateForDateTimeServer ", ex.Message)
        End Try
        Return StrChkTime
    End Function

    ''' <summary>
    ''' The date in the text as yyyy-MM-dd, read with oGlobalCulture (day first); text that is no
    ''' date comes back as it is.
    ''' </summary>
    Private Function NormalizeFormatDate(ByVal strDate As String) As String
        Dim dtDate As Date
        If Date.TryParse(strDate, oGlobalCulture, Globalization.DateTimeStyles.None, dtDate) Then
            Return dtDate.ToString("yyyy-MM-dd")
        End If
        Return strDate
    End Function

    ''' <summary>
    ''' Both the shown text and the new text are reduced to two-decimal form before comparing, so
    ''' "1234.5" over a shown "1,234.50" counts as unchanged and is not redrawn. Non-numeric text
    ''' such as a time is compared as it is.
    ''' </summary>
    Private Sub RefreshTextMatrixIndex(ByVal Row As Single, ByVal Col As Single, ByVal Value As String)
        Dim ValueOld As String
        Dim ValueFormat As String
        Try
            ' Fresh Graphics are taken before the DrawCell below uses gDCIndex.
            GetDC()
            'Check Valude IsNumeric Grid Name
            ValueOld = oGridIndex.TextMatrix(Row, Col)
            If IsNumeric(ValueOld) = True Then
                ValueOld = CDbl(ValueOld).ToString("#,##0.00")
            End If

            ValueFormat = Value
            If IsNumeric(ValueFormat) = True Then
                ValueFormat = CDbl(ValueFormat).ToString("#,##0.00")
            End If

            If ValueFormat <> ValueOld Then
                ' The caller's text is stored, not the reformatted one, and only this cell is
                ' redrawn instead of the whole box.
                oGridIndex.TextMatrix(Row, Col) = Value
                oGridIndex.DrawCell(Row, Col, gDCIndex)
            End If
        Catch ex As Exception
            RaiseEvent SendErrorMsg("Sub RefreshTextMatrixIndex ", ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Commodity version of RefreshTextMatrixIndex, comparing at two decimals and drawing with
    ''' gDCComm.
    ''' </summary>
    Private Sub RefreshTextMatrixCommod(ByVal Row As Single, ByVal Col As Single, ByVal Val As String)
        Dim ValueOld As String
        Dim ValueFormat As String
        Try
            GetDC()
            ValueOld = oGridComm.TextMatrix(Row, Col)
            If IsNumeric(ValueOld) = True Then
                ValueOld = CDbl(ValueOld).ToString("#,##0.00")
            End If

            ValueFormat = Val
            If IsNumeric(ValueFormat) = True Then
                ValueFormat = CDbl(ValueFormat).ToString("#,##0.00")
            End If

            If ValueFormat <> ValueOld Then
                oGridComm.TextMatrix(Row, Col) = Val
                oGridComm.DrawCell(Row, Col, gDCComm)
            End If
        Catch ex As Exception
            RaiseEvent SendErrorMsg("Sub RefreshTextMatrixCommod ", ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Exchange version: values are compared at four decimals, so 1.23451 and 1.23454 both read
    ''' 1.2345 and cause no redraw.
    ''' </summary>
    Private Sub RefreshTextMatrixExchange(ByVal Row As Single, ByVal Col As Single, ByVal Val As String)
        Dim ValueOld As String
        Dim ValueFormat As String
        Try
            GetDC()
            ValueOld = oGridExChg.TextMatrix(Row, Col)
            If IsNumeric(ValueOld) = True Then
                ValueOld = CDbl(ValueOld).ToString("#,##0.0000")
            End If

            ValueFormat = Val
            If IsNumeric(ValueFormat) = True Then
                ValueFormat = CDbl(ValueFormat).ToString("#,##0.0000")
            End If

            If ValueFormat <> ValueOld Then
                oGridExChg.TextMatrix(Row, Col) = Val
                oGridExChg.DrawCell(Row, Col, gDCExChg)
            End If
        Catch ex As Exception
            RaiseEvent SendErrorMsg("Sub RefreshTextMatrixExchange ", ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Disposes the three previous Graphics and creates new ones from the current box handles, then
    ''' gives each grid its own. It runs before nearly every direct draw, so resizing or re-creating
    ''' a box never leaves a grid drawing with a Graphics object for the old handle.
    ''' </summary>
    Private Sub GetDC()
        Try
            If gDCIndex IsNot Nothing Then gDCIndex.Dispose()
            If gDCExChg IsNot Nothing Then gDCExChg.Dispose()
            If gDCComm IsNot Nothing Then gDCComm.Dispose()
            gDCIndex = Graphics.FromHwnd(PictureBox1.Handle)
            gDCExChg = Graphics.FromHwnd(PictureBox2.Handle)
            gDCComm = Graphics.FromHwnd(PictureBox3.Handle)
            ' Each grid keeps its own gDC reference, so this assignment has to follow the
            ' recreation above or the grids would hold disposed objects.
            oGridIndex.gDC = gDCIndex
            oGridExChg.gDC = gDCExChg
            oGridComm.gDC = gDCComm
        Catch ex As Exception
            RaiseEvent SendErrorMsg("Sub GetDC ", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Adds the first row to each grid and turns it into the header: the names from arrColName,
    ''' bold, in the header colors. It runs in LoadControl after DrawHeadTable has created the
    ''' columns and before any data row is added, which is why data rows start at 2.
    ''' </summary>
    Private Sub SetHeadTableFormat()
        Dim intcol As Byte
        Try

            ' Grid rows are counted from 1, so this first AddItem creates row 1, which the loop
            ' writes into.
            oGridIndex.AddItem("")
            oGridExChg.AddItem("")
            oGridComm.AddItem("")

            For intcol = 1 To arrColName.Length - 1
                oGridIndex.TextMatrix(1, intcol) = arrColName(intcol)
                oGridIndex.ForeColorMatrix(1, intcol) = m_FontHeaderColor
                oGridIndex.BackColorMatrix(1, intcol) = m_HeaderBgColor
                oGridIndex.FontBoldMatrix(1, intcol) = True

                oGridExChg.TextMatrix(1, intcol) = arrColName(intcol)
                oGridExChg.ForeColorMatrix(1, intcol) = m_FontHeaderColor
                oGridExChg.BackColorMatrix(1, intcol) = m_HeaderBgColor
                oGridExChg.FontBoldMatrix(1, intcol) = True

                oGridComm.TextMatrix(1, intcol) = arrColName(intcol)
                oGridComm.ForeColorMatrix(1, intcol) = m_FontHeaderColor
                oGridComm.BackColorMatrix(1, intcol) = m_HeaderBgColor
                oGridComm.FontBoldMatrix(1, intcol) = True
            Next
        Catch ex As Exception
            RaiseEvent SendErrorMsg("Sub SetHeadTableFormat ", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' "12.5" comes back as "12.5", while "", "N/A" or any other non-numeric text comes back as
    ''' "0", since assigning 0 to the String parameter stores "0". Only the Catch path returns an
    ''' empty string.
    ''' </summary>
    Private Function ChkVal(ByVal Val As String) As String
        Try
            If Val = "" OrElse Not IsNumeric(Val) Then
                Val = 0
            End If
        Catch ex As Exception
            RaiseEvent SendErrorMsg("Function ChkVal ", ex.Message)
            Return ""
        End Try
        Return Val
    End Function

    ''' <summary>
    ''' Clears FlagGetWsComplete, then starts the request for every authorized table that has none
    ''' outstanding. If no table is authorized, no request starts, AddDataToGrid is never called,
    ''' and FlagGetWsComplete stays False.
    ''' </summary>
    Private Sub GetWebService()
        FlagGetWsComplete = False
        GetWsIndex()                'Web Services Foreign Index
        GetWsExChg()               'Web Services Foreign ExChange
        GetWsComm()                'Web Services Foreign Commod

    End Sub

    ''' <summary>
    ''' Sends the index request only when the table is authorized and has no request outstanding, so
    ''' a second call while waiting does nothing.
    ''' </summary>
    Private Sub GetWsIndex()
        Try
            If FlagGetIndex AndAlso bForIdxAuth Then
                ' The second argument is the only one that differs between the three requests, and
                ' each table sends its own value; the reply arrives later in
                ' wsIndex_ReturnValueCompleted.
                wsIndex.ReturnValueAsync(m_KeyAuth, "020", "")
                ' The flag is cleared only after the async call returns without throwing; if
                ' sending fails, it stays True and the table counts as done.
                FlagGetIndex = False
                RaiseEvent StartGetWs("", "ForeignIndex")
            End If
        Catch ex As Exception
            RaiseEvent SendErrorMsg("Sub GetWsIndex ", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Same gate as GetWsIndex, for the exchange table; the reply arrives in
    ''' wsExChg_ReturnValueCompleted.
    ''' </summary>
    Private Sub GetWsExChg()
        Try
            If FlagGetExChg AndAlso bForExChgAuth Then
                wsExChg.ReturnValueAsync(m_KeyAuth, "021", "")
                FlagGetExChg = False
                RaiseEvent StartGetWs("", "ForeignExChange")
            End If
        Catch ex As Exception
            RaiseEvent SendErrorMsg("Sub GetWsExChg ", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Same gate as GetWsIndex, for the commodity table; the reply arrives in
    ''' wsComm_ReturnValueCompleted.
    ''' </summary>
    Private Sub GetWsComm()
        Try
            If FlagGetComm AndAlso bForCommAuth Then
                wsComm.ReturnValueAsync(m_KeyAuth, "022", "")
                FlagGetComm = False
                RaiseEvent StartGetWs("", "ForeignCommod")
            End If
        Catch ex As Exception
            RaiseEvent SendErrorMsg("Sub GetWsComm ", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Adds one row after the header for each symbol in each list and fills it: alignment, number
    ''' formats, the eleven values, the underlines on Close and Reference, and the normal color for
    ''' Holiday and Reference. Up and down colors are left to SetFontColor, which AddDataToGrid
    ''' calls right after.
    ''' </summary>
    Private Sub PaintGrid()
        Dim Symbol As New clsSymbol
        Dim symComm As New clsSymbol
        Dim iDeep As Byte
        Dim iSym As Byte
        Try
            GetDC()
            ' Grid rows start at 2 because row 1 is the header, so list item iDeep - 2 goes in row
            ' iDeep; for example, the first symbol (item 0) lands in row 2.
            iDeep = 2

            'หุ้น Foreign Index
            If oListIndex IsNot Nothing AndAlso oListIndex.Symbols.Count >= 1 Then
                For iSym = 0 To oListIndex.Symbols.Count - 1
                    oGridIndex.AddItem("")
                    oGridIndex.TextAlignMatrix(iDeep, 1) = clsGridList.TextAlign.Left
                    oGridIndex.TextAlignMatrix(iDeep, 2) = clsGridList.TextAlign.Right
                    oGridIndex.TextAlignMatrix(iDeep, 3) = clsGridList.TextAlign.Right
                    oGridIndex.TextAlignMatrix(iDeep, 4) = clsGridList.TextAlign.Right
                    oGridIndex.TextAlignMatrix(iDeep, 5) = clsGridList.TextAlign.Right
                    oGridIndex.TextAlignMatrix(iDeep, 6) = clsGridList.TextAlign.Right
                    oGridIndex.TextAlignMatrix(iDeep, 7) = clsGridList.TextAlign.Right
                    oGridIndex.TextAlignMatrix(iDeep, 8) = clsGridList.TextAlign.Right
                    oGridIndex.TextAlignMatrix(iDeep, 9) = clsGridList.TextAlign.Right
                    oGridIndex.TextAlignMatrix(iDeep, 10) = clsGridList.TextAlign.Left
                    oGridIndex.TextAlignMatrix(iDeep, 11) = clsGridList.TextAlign.Left
                    ' Index and commodity columns 2 to 8 are formatted with two decimals, and
                    ' exchange columns with four.
                    oGridIndex.FormatStringMatrix(iDeep, 2) = "#,##0.00"
                    oGridIndex.FormatStringMatrix(iDeep, 3) = "#,##0.00"
                    oGridIndex.FormatStringMatrix(iDeep, 4) = "#,##0.00"
                    oGridIndex.FormatStringMatrix(iDeep, 5) = "#,##0.00"
                    oGridIndex.FormatStringMatrix(iDeep, 6) = "#,##0.00"
                    oGridIndex.FormatStringMatrix(iDeep, 7) = "#,##0.00"
                    oGridIndex.FormatStringMatrix(iDeep, 8) = "#,##0.00"
                    ' The row counter also serves as the list index, so iSym only counts the
                    ' passes.
                    Symbol = oListIndex.Symbols.Item(iDeep - 2)

                    oGridIndex.TextMatrix(iDeep, 1) = Symbol.Symbol
                    oGridIndex.TextMatrix(iDeep, 2) = Symbol.Prev
                    oGridIndex.TextMatrix(iDeep, 3) = Symbol.Open
                    oGridIndex.TextMatrix(iDeep, 4) = Symbol.High
                    oGridIndex.TextMatrix(iDeep, 5) = Symbol.Low
                    oGridIndex.TextMatrix(iDeep, 6) = Symbol.Close
                    oGridIndex.TextMatrix(iDeep, 7) = Symbol.Chg
                    ' Only %Chg is formatted here; the other numbers are stored as received and
                    ' shown with the FormatStringMatrix set above.
                    oGridIndex.TextMatrix(iDeep, 8) = Format(CDbl(Symbol.PChg), "#,##0.00")
                    oGridIndex.TextMatrix(iDeep, 9) = Symbol.Time
                    oGridIndex.TextMatrix(iDeep, 10) = Symbol.Holiday
                    oGridIndex.TextMatrix(iDeep, 11) = Symbol.Ref

                    oGridIndex.ForeColorMatrix(iDeep, 10) = m_NormalColor
                    ' Close and Reference are underlined, matching the cells that take a double
                    ' click (column 6) or a click (column 11).
                    oGridIndex.TextUnderlineMatrix(iDeep, 6) = True
                    oGridIndex.TextUnderlineMatrix(iDeep, 11) = True
                    oGridIndex.ForeColorMatrix(iDeep, 11) = m_NormalColor
                    iDeep += 1

                Next
            End If

            'หุ้น ต่างประเทศ Exchange
            iDeep = 2
            ' Same row layout as the index grid, but with four-decimal formats.
            If oListExChg IsNot Nothing AndAlso oListExChg.Symbols.Count >= 1 Then
                For iSym = 0 To oListExChg.Symbols.Count - 1
                    oGridExChg.AddItem("")
                    oGridExChg.TextAlignMatrix(iDeep, 1) = clsGridList.TextAlign.Left
                    oGridExChg.TextAlignMatrix(iDeep, 2) = clsGridList.TextAlign.Right
                    oGridExChg.TextAlignMatrix(iDeep, 3) = clsGridList.TextAlign.Right
                    oGridExChg.TextAlignMatrix(iDeep, 4) = clsGridList.TextAlign.Right
                    oGridExChg.TextAlignMatrix(iDeep, 5) = clsGridList.TextAlign.Right
                    oGridExChg.TextAlignMatrix(iDeep, 6) = clsGridList.TextAlign.Right
                    oGridExChg.TextAlignMatrix(iDeep, 7) = clsGridList.TextAlign.Right
                    oGridExChg.TextAlignMatrix(iDeep, 8) = clsGridList.TextAlign.Right
                    oGridExChg.TextAlignMatrix(iDeep, 9) = clsGridList.TextAlign.Right
                    oGridExChg.TextAlignMatrix(iDeep, 10) = clsGridList.TextAlign.Left
                    oGridExChg.TextAlignMatrix(iDeep, 11) = clsGridList.TextAlign.Left
                    oGridExChg.FormatStringMatrix(iDeep, 2) = "#,##0.0000"
                    oGridExChg.FormatStringMatrix(iDeep, 3) = "#,##0.0000"
                    oGridExChg.FormatStringMatrix(iDeep, 4) = "#,##0.0000"
                    oGridExChg.FormatStringMatrix(iDeep, 5) = "#,##0.0000"
                    oGridExChg.FormatStringMatrix(iDeep, 6) = "#,##0.0000"
                    oGridExChg.FormatStringMatrix(iDeep, 7) = "#,##0.0000"
                    oGridExChg.FormatStringMatrix(iDeep, 8) = "#,##0.0000"
                    Symbol = oListExChg.Symbols.Item(iDeep - 2)

                    ' The leading space only shifts the exchange symbol visually; DataIn, the
                    ' mouse handlers and GetSymbolName all trim it before comparing.
                    oGridExChg.TextMatrix(iDeep, 1) = " " & Symbol.Symbol
                    oGridExChg.TextMatrix(iDeep, 2) = Symbol.Prev
                    oGridExChg.TextMatrix(iDeep, 3) = Symbol.Open
                    oGridExChg.TextMatrix(iDeep, 4) = Symbol.High
                    oGridExChg.TextMatrix(iDeep, 5) = Symbol.Low
                    oGridExChg.TextMatrix(iDeep, 6) = Symbol.Close
                    oGridExChg.TextMatrix(iDeep, 7) = Symbol.Chg
                    oGridExChg.TextMatrix(iDeep, 8) = Format(CDbl(Symbol.PChg), "#,##0.0000")
                    oGridExChg.TextMatrix(iDeep, 9) = Symbol.Time
                    oGridExChg.TextMatrix(iDeep, 10) = Symbol.Holiday
                    oGridExChg.TextMatrix(iDeep, 11) = Symbol.Ref

                    oGridExChg.ForeColorMatrix(iDeep, 10) = m_NormalColor
                    oGridExChg.TextUnderlineMatrix(iDeep, 6) = True
                    oGridExChg.TextUnderlineMatrix(iDeep, 11) = True
                    oGridExChg.ForeColorMatrix(iDeep, 11) = m_NormalColor
                    iDeep += 1
                Next
            End If

            'หุ้น Upcountry Commod
            iDeep = 2
            ' Same row layout as the index grid, with two-decimal formats.
            If oListComm IsNot Nothing AndAlso oListComm.Symbols.Count >= 1 Then
                For iSym = 0 To oListComm.Symbols.Count - 1
                    oGridComm.AddItem("")

                    oGridComm.TextAlignMatrix(iDeep, 1) = clsGridList.TextAlign.Left
                    oGridComm.TextAlignMatrix(iDeep, 2) = clsGridList.TextAlign.Right
                    oGridComm.TextAlignMatrix(iDeep, 3) = clsGridList.TextAlign.Right
                    oGridComm.TextAlignMatrix(iDeep, 4) = clsGridList.TextAlign.Right
                    oGridComm.TextAlignMatrix(iDeep, 5) = clsGridList.TextAlign.Right
                    oGridComm.TextAlignMatrix(iDeep, 6) = clsGridList.TextAlign.Right
                    oGridComm.TextAlignMatrix(iDeep, 7) = clsGridList.TextAlign.Right
                    oGridComm.TextAlignMatrix(iDeep, 8) = clsGridList.TextAlign.Right
                    oGridComm.TextAlignMatrix(iDeep, 9) = clsGridList.TextAlign.Right
                    oGridComm.TextAlignMatrix(iDeep, 10) = clsGridList.TextAlign.Left
                    oGridComm.TextAlignMatrix(iDeep, 11) = clsGridList.TextAlign.Left
                    oGridComm.FormatStringMatrix(iDeep, 2) = "#,##0.00"
                    oGridComm.FormatStringMatrix(iDeep, 3) = "#,##0.00"
                    oGridComm.FormatStringMatrix(iDeep, 4) = "#,##0.00"
                    oGridComm.FormatStringMatrix(iDeep, 5) = "#,##0.00"
                    oGridComm.FormatStringMatrix(iDeep, 6) = "#,##0.00"
                    oGridComm.FormatStringMatrix(iDeep, 7) = "#,##0.00"
                    oGridComm.FormatStringMatrix(iDeep, 8) = "#,##0.00"
                    symComm = oListComm.Symbols.Item(iDeep - 2)

                    oGridComm.TextMatrix(iDeep, 1) = symComm.Symbol
                    oGridComm.TextMatrix(iDeep, 2) = symComm.Prev
                    oGridComm.TextMatrix(iDeep, 3) = symComm.Open
                    oGridComm.TextMatrix(iDeep, 4) = symComm.High
                    oGridComm.TextMatrix(iDeep, 5) = symComm.Low
                    oGridComm.TextMatrix(iDeep, 6) = symComm.Close
                    oGridComm.TextMatrix(iDeep, 7) = symComm.Chg
                    oGridComm.TextMatrix(iDeep, 8) = Format(CDbl(symComm.PChg), "#,##0.00")
                    oGridComm.TextMatrix(iDeep, 9) = symComm.Time
                    oGridComm.TextMatrix(iDeep, 10) = symComm.Holiday
                    oGridComm.TextMatrix(iDeep, 11) = symComm.Ref

                    oGridComm.ForeColorMatrix(iDeep, 10) = m_NormalColor
                    oGridComm.TextUnderlineMatrix(iDeep, 6) = True
                    oGridComm.TextUnderlineMatrix(iDeep, 11) = True
                    oGridComm.ForeColorMatrix(iDeep, 11) = m_NormalColor
                    iDeep += 1
                Next
            End If
        Catch ex As Exception
            RaiseEvent SendErrorMsg("Sub PaintGrid ", ex.Message)
        Finally
            ' The Finally runs even after a failure partway through, and leaves earlier rows in
            ' place.
            Symbol = Nothing
            symComm = Nothing

        End Try

    End Sub

    ''' <summary>
    ''' Colors column 9 of every data row in all three grids, redrawing only the cells whose color
    ''' changes.
    ''' </summary>
    Private Sub SetDateTimeColor()
        Dim cRows As Byte
        Try
            For cRows = 2 To oGridIndex.Rows
                RefreshFontColorIndex(cRows, 9, m_DateTimeColor)
            Next
            For cRows = 2 To oGridExChg.Rows
                RefreshFontColorExchange(cRows, 9, m_DateTimeColor)
            Next
            For cRows = 2 To oGridComm.Rows
                RefreshFontColorCommod(cRows, 9, m_DateTimeColor)
            Next
        Catch ex As Exception
            RaiseEvent SendErrorMsg("Sub SetDateTimeColor ", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Colors columns 10 and 11 of every data row with the normal color, redrawing only cells that
    ''' change.
    ''' </summary>
    Private Sub SetNormalColor()
        Dim cRows As Byte

        Try
            For cRows = 2 To oGridIndex.Rows
                RefreshFontColorIndex(cRows, 10, m_NormalColor)
                RefreshFontColorIndex(cRows, 11, m_NormalColor)
            Next
            For cRows = 2 To oGridExChg.Rows
                RefreshFontColorExchange(cRows, 10, m_NormalColor)
                RefreshFontColorExchange(cRows, 11, m_NormalColor)
            Next
            For cRows = 2 To oGridComm.Rows
                RefreshFontColorCommod(cRows, 10, m_NormalColor)
                RefreshFontColorCommod(cRows, 11, m_NormalColor)
            Next

        Catch ex As Exception
            RaiseEvent SendErrorMsg("Sub SetRemarkColor ", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Colors column 2 of every data row with the Prev color.
    ''' </summary>
    Private Sub SetPrevColor()
        Dim cRows As Byte

        Try
            For cRows = 2 To oGridIndex.Rows
                RefreshFontColorIndex(cRows, 2, m_PrevColor)
            Next

            For cRows = 2 To oGridExChg.Rows
                RefreshFontColorExchange(cRows, 2, m_PrevColor)
            Next
            For cRows = 2 To oGridComm.Rows
                RefreshFontColorCommod(cRows, 2, m_PrevColor)
            Next

        Catch ex As Exception
            RaiseEvent SendErrorMsg("Sub SetPrevColor ", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Only border settings change; the callers repaint afterwards.
    ''' </summary>
    Private Sub SetGridColor()
        oGridIndex.Border = True
        oGridIndex.BorderColor = m_GridColor
        oGridExChg.Border = True
        oGridExChg.BorderColor = m_GridColor
        oGridComm.Border = True
        oGridComm.BorderColor = m_GridColor
    End Sub

    ''' <summary>
    ''' Writes the header background into row 1 of each grid; the caller repaints.
    ''' </summary>
    Private Sub SetHeaderBgColor()
        Dim col As Single

        For col = 1 To arrColName.Length - 1
            oGridIndex.BackColorMatrix(1, col) = m_HeaderBgColor
            oGridExChg.BackColorMatrix(1, col) = m_HeaderBgColor
            oGridComm.BackColorMatrix(1, col) = m_HeaderBgColor
        Next
    End Sub

    ''' <summary>
    ''' Writes the header text color into row 1 of each grid; the caller repaints.
    ''' </summary>
    Private Sub SetFontHeaderColor()
        Dim col As Single

        For col = 1 To arrColName.Length - 1
            oGridIndex.ForeColorMatrix(1, col) = m_FontHeaderColor
            oGridExChg.ForeColorMatrix(1, col) = m_FontHeaderColor
            oGridComm.ForeColorMatrix(1, col) = m_FontHeaderColor
        Next
    End Sub


    ''' <summary>
    ''' Sets the background of the control, the boxes and the grids, and also resets the back color
    ''' of column 6 in every data row. Column 6 is the cell that clsFlash is built for, with
    ''' m_BgColor.
    ''' </summary>
    Private Sub SetBgcolor()
        Dim cRows As Byte

        Try
            Me.BackColor = m_BgColor
            PictureBox1.BackColor = m_BgColor
            oGridIndex.BackColor = m_BgColor
            PictureBox2.BackColor = m_BgColor
            oGridExChg.BackColor = m_BgColor
            PictureBox3.BackColor = m_BgColor
            oGridComm.BackColor = m_BgColor

            For cRows = 2 To oGridIndex.Rows
                oGridIndex.BackColorMatrix(cRows, 6) = m_BgColor
            Next
            For cRows = 2 To oGridExChg.Rows
                oGridExChg.BackColorMatrix(cRows, 6) = m_BgColor
            Next
            For cRows = 2 To oGridComm.Rows
                oGridComm.BackColorMatrix(cRows, 6) = m_BgColor
            Next

        Catch ex As Exception
            RaiseEvent SendErrorMsg("Sub SetBgcolor ", ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Only the grids' font size is set here; widths are measured again separately in
    ''' SetMinColumnWidth.
    ''' </summary>
    Private Sub SetFontSize()
        oGridIndex.FontSize = m_FontSize
        oGridExChg.FontSize = m_FontSize
        oGridComm.FontSize = m_FontSize
    End Sub

    Private Sub SetFontName()
        oGridIndex.FontName = m_FontName
        oGridExChg.FontName = m_FontName
        oGridComm.FontName = m_FontName
    End Sub

    ''' <summary>
    ''' First coloring of all three grids after PaintGrid. It writes ForeColorMatrix directly
    ''' without DrawCell, because AddDataToGrid refreshes the boxes right afterwards. Prev and time
    ''' get their fixed colors, while column 1, Chg and %Chg follow the sign of Chg.
    ''' </summary>
    Private Sub SetFontColor()
        Dim intCol As Single
        Dim KeyColor As System.Drawing.Color
        Dim DoubleVal As Double
        Dim DoubleCompValue As Double
        Dim iRow As Single
        Try
            For iRow = 2 To oGridIndex.Rows
                oGridIndex.ForeColorMatrix(iRow, 2) = m_PrevColor
                oGridIndex.ForeColorMatrix(iRow, 9) = m_DateTimeColor
                ' An empty Chg cell is filled with "0.00", so the CDbl below does not fail and the
                ' row gets the no-change color.
                If oGridIndex.TextMatrix(iRow, 7) = "" Then
                    oGridIndex.TextMatrix(iRow, 7) = "0.00"
                End If
                DoubleVal = CDbl(oGridIndex.TextMatrix(iRow, 7))
                If DoubleVal = 0 Then
                    KeyColor = m_NoChgColor
                Else
                    KeyColor = GetCompareColor(CDbl(0).ToString("#,##0.00"), DoubleVal.ToString("#,##0.00"))
                End If
                oGridIndex.ForeColorMatrix(iRow, 1) = KeyColor
                oGridIndex.ForeColorMatrix(iRow, 7) = KeyColor
                oGridIndex.ForeColorMatrix(iRow, 8) = KeyColor
                For intCol = 3 To 6
                    ' Open to Close are compared with Prev: with Prev 50.00, Open 49.75 gets the
                    ' down color and Close 50.00 the no-change color.
                    DoubleCompValue = oGridIndex.TextMatrix(iRow, 2)
                    DoubleVal = CDbl(oGridIndex.TextMatrix(iRow, intCol))
                    If DoubleVal = 0 Then
                        KeyColor = NoChgColor
                    Else
                        KeyColor = GetCompareColor(DoubleCompValue.ToString("#,##0.00"), DoubleVal.ToString("#,##0.00"))
                    End If
                    oGridIndex.ForeColorMatrix(iRow, intCol) = KeyColor
                Next
            Next
            For iRow = 2 To oGridExChg.Rows
                oGridExChg.ForeColorMatrix(iRow, 2) = m_PrevColor
                oGridExChg.ForeColorMatrix(iRow, 9) = m_DateTimeColor
                If oGridExChg.TextMatrix(iRow, 7) = "" Then
                    oGridExChg.TextMatrix(iRow, 7) = "0.00"
                End If
                DoubleVal = CDbl(oGridExChg.TextMatrix(iRow, 7))
                If DoubleVal = 0 Then
                    KeyColor = m_NoChgColor
                Else
                    KeyColor = GetCompareColor(CDbl(0).ToString("#,##0.0000"), DoubleVal.ToString("#,##0.0000"))
                End If

                oGridExChg.ForeColorMatrix(iRow, 1) = KeyColor
                oGridExChg.ForeColorMatrix(iRow, 7) = KeyColor
                oGridExChg.ForeColorMatrix(iRow, 8) = KeyColor
                For intCol = 3 To 6
                    DoubleCompValue = oGridExChg.TextMatrix(iRow, 2)
                    DoubleVal = CDbl(oGridExChg.TextMatrix(iRow, intCol))
                    If DoubleVal = 0 Then
                        KeyColor = m_NoChgColor
                    Else
                        KeyColor = GetCompareColor(DoubleCompValue.ToString("#,##0.0000"), DoubleVal.ToString("#,##0.0000"))
                    End If
                    oGridExChg.ForeColorMatrix(iRow, intCol) = KeyColor
                Next
            Next
            For iRow = 2 To oGridComm.Rows
                oGridComm.ForeColorMatrix(iRow, 2) = m_PrevColor
                oGridComm.ForeColorMatrix(iRow, 9) = m_DateTimeColor
                If oGridComm.TextMatrix(iRow, 7) = "" Then
                    oGridComm.TextMatrix(iRow, 7) = "0.00"
                End If
                DoubleVal = CDbl(oGridComm.TextMatrix(iRow, 7))
                If DoubleVal = 0 Then
                    KeyColor = m_NoChgColor
                Else
                    KeyColor = GetCompareColor(CDbl(0).ToString("#,##0.00"), DoubleVal.ToString("#,##0.00"))
                End If
                oGridComm.ForeColorMatrix(iRow, 1) = KeyColor
                oGridComm.ForeColorMatrix(iRow, 7) = KeyColor
                oGridComm.ForeColorMatrix(iRow, 8) = KeyColor
                For intCol = 3 To 6
                    DoubleCompValue = oGridComm.TextMatrix(iRow, 2)
                    DoubleVal = CDbl(oGridComm.TextMatrix(iRow, intCol))
                    If DoubleVal = 0 Then
                        KeyColor = NoChgColor
                    Else
                        KeyColor = GetCompareColor(DoubleCompValue.ToString("#,##0.00"), DoubleVal.ToString("#,##0.00"))
                    End If
                    oGridComm.ForeColorMatrix(iRow, intCol) = KeyColor
                Next
            Next
        Catch ex As Exception
            RaiseEvent SendErrorMsg("Sub SetFontColor ", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Recolors every data row of the commodity grid after the up, no-change or down color changes,
    ''' redrawing only cells whose color differs. Column 1, Chg and %Chg follow the sign of Chg, and
    ''' Open to Close are compared with Prev.
    ''' </summary>
    Private Sub RefreshFontColorCommod()
        Dim intCol As Single
        Dim KeyColor As System.Drawing.Color
        Dim DoubleVal As Double
        Dim DoubleCompValue As Double
        Dim iRow As Single
        Try

            'Prev,Open,High,Low,Close
            For iRow = 2 To oGridComm.Rows
                ' An empty Chg cell is filled with 0 before CDbl reads it.
                If oGridComm.TextMatrix(iRow, 7) = "" Then
                    oGridComm.TextMatrix(iRow, 7) = 0
                End If
                DoubleVal = CDbl(oGridComm.TextMatrix(iRow, 7))
                If DoubleVal = 0 Then
                    KeyColor = m_NoChgColor
                Else
                    KeyColor = GetCompareColor(CDbl(0).ToString("#,##0.00"), DoubleVal.ToString("#,##0.00"))
                End If

                '1 Symbol
                Call RefreshFontColorCommod(iRow, 1, KeyColor)
                '7 Chg
                Call RefreshFontColorCommod(iRow, 7, KeyColor)
                '8 %Chg
                Call RefreshFontColorCommod(iRow, 8, KeyColor)
                For intCol = 3 To 6
                    DoubleCompValue = CDbl(oGridComm.TextMatrix(iRow, 2))
                    DoubleVal = CDbl(oGridComm.TextMatrix(iRow, intCol))
                    If DoubleVal = 0 Then
                        KeyColor = NoChgColor
                    Else
                        KeyColor = GetCompareColor(DoubleCompValue.ToString("#,##0.00"), DoubleVal.ToString("#,##0.00"))
                    End If
                    Call RefreshFontColorCommod(iRow, intCol, KeyColor)
                Next
            Next

        Catch ex As Exception
            RaiseEvent SendErrorMsg("Sub RefreshColorExchange ", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Exchange version of the recolor routine, comparing at four decimals.
    ''' </summary>
    Private Sub RefreshFontColorExchange()
        Dim intCol As Single
        Dim KeyColor As System.Drawing.Color
        Dim DoubleVal As Double
        Dim DoubleCompValue As Double
        Dim iRow As Single
        Try
            'Prev,Open,High,Low,Close
            For iRow = 2 To oGridExChg.Rows
                If oGridExChg.TextMatrix(iRow, 7) = "" Then
                    oGridExChg.TextMatrix(iRow, 7) = 0
                End If
                DoubleVal = CDbl(oGridExChg.TextMatrix(iRow, 7))
                If DoubleVal = 0 Then
                    KeyColor = m_NoChgColor
                Else
                    KeyColor = GetCompareColor(CDbl(0).ToString("#,##0.0000"), DoubleVal.ToString("#,##0.0000"))
                End If

                '1 Symbol
                Call RefreshFontColorExchange(iRow, 1, KeyColor)
                '7 Chg
                Call RefreshFontColorExchange(iRow, 7, KeyColor)
                '8 %Chg
                Call RefreshFontColorExchange(iRow, 8, KeyColor)
                For intCol = 3 To 6
                    DoubleCompValue = oGridExChg.TextMatrix(iRow, 2)
                    DoubleVal = CDbl(oGridExChg.TextMatrix(iRow, intCol))
                    If DoubleVal = 0 Then
                        KeyColor = m_NoChgColor
                    Else
                        KeyColor = GetCompareColor(DoubleCompValue.ToString("#,##0.0000"), DoubleVal.ToString("#,##0.0000"))
                    End If
                    Call RefreshFontColorExchange(iRow, intCol, KeyColor)
                Next
            Next

        Catch ex As Exception
            RaiseEvent SendErrorMsg("Sub RefreshColorExchange ", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Index version of the recolor routine, comparing at two decimals.
    ''' </summary>
    Private Sub RefreshFontColorIndex()
        Dim intCol As Single
        Dim KeyColor As System.Drawing.Color
        Dim DoubleVal As Double
        Dim DoubleCompValue As Double
        Dim iRow As Single
        Try

            'Prev,Open,High,Low,Close
            For iRow = 2 To oGridIndex.Rows
                If oGridIndex.TextMatrix(iRow, 7) = "" Then
                    oGridIndex.TextMatrix(iRow, 7) = 0
                End If
                DoubleVal = CDbl(oGridIndex.TextMatrix(iRow, 7))
                If DoubleVal = 0 Then
                    KeyColor = m_NoChgColor
                Else
                    KeyColor = GetCompareColor(CDbl(0).ToString("#,##0.00"), DoubleVal.ToString("#,##0.00"))
                End If

                '1 Symbol
                Call RefreshFontColorIndex(iRow, 1, KeyColor)
                '7 Chg
                Call RefreshFontColorIndex(iRow, 7, KeyColor)
                '8 %Chg
                Call RefreshFontColorIndex(iRow, 8, KeyColor)
                For intCol = 3 To 6
                    DoubleCompValue = CDbl(oGridIndex.TextMatrix(iRow, 2))
                    DoubleVal = CDbl(oGridIndex.TextMatrix(iRow, intCol))
                    If DoubleVal = 0 Then
                        KeyColor = m_NoChgColor
                    Else
                        KeyColor = GetCompareColor(DoubleCompValue.ToString("#,##0.00"), DoubleVal.ToString("#,##0.00"))
                    End If
                    Call RefreshFontColorIndex(iRow, intCol, KeyColor)
                Next
            Next

        Catch ex As Exception
            RaiseEvent SendErrorMsg("Sub RefreshColor ", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Measures each column's sample text in the current font on that grid's Graphics, and keeps
    ''' the rounded width as the minimum: a sample measuring 61.6 pixels gives 62. It needs GetDC
    ''' and SetArrTextColWidth to have run, which LoadControl does first.
    ''' </summary>
    Private Sub SetMinColumnWidth()
        Dim Size As System.Drawing.SizeF
        Dim iCols As Single
        ' The Font is created outside the Try, so a failure here reaches the caller; the Finally
        ' disposes it once measuring ends.
        Dim Font As New Font(m_FontName, m_FontSize)

        Try
            'Header
            For iCols = 1 To arrColName.Length - 1
                Size = gDCIndex.MeasureString(arrTextColIndex(iCols), Font)
                arrMinWidthIndex(iCols) = Round(Size.Width)
            Next

            For iCols = 1 To arrColName.Length - 1
                Size = gDCExChg.MeasureString(arrTextColExChg(iCols), Font)
                arrMinWidthExChg(iCols) = Round(Size.Width)
            Next

            For iCols = 1 To arrColName.Length - 1
                Size = gDCComm.MeasureString(arrTextColComm(iCols), Font)
                arrMinWidthComm(iCols) = Round(Size.Width)
            Next

        Catch ex As Exception
            RaiseEvent SendErrorMsg("Sub SetMinColumnWidth ", ex.Message)
        Finally
            Size = Nothing
            Font.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' The strings that callers pass arrive as Doubles, so values are compared at the precision
    ''' they were formatted to. Greater gives the up color, smaller the down color, and equal the
    ''' no-change color: compare 0.00 with -1.25 and the result is down.
    ''' </summary>
    Private Function GetCompareColor(ByVal CompareValue As Double, ByVal InputValue As Double) As System.Drawing.Color
        Try
            If InputValue > CompareValue Then
                Return m_UpColor
            ElseIf InputValue < CompareValue Then
                Return m_DownColor
            Else
                Return m_NoChgColor
            End If
        Catch ex As Exception
            RaiseEvent SendErrorMsg("Function GetCompareColor ", ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Redraws one cell only when its color actually changes, taking fresh Graphics first; every
    ''' recolor path goes through this method, the exchange version or the commodity version.
    ''' </summary>
    Private Sub RefreshFontColorIndex(ByVal Row As Single, ByVal Col As Single, ByVal Color As System.Drawing.Color)
        Try
            If oGridIndex.ForeColorMatrix(Row, Col) <> Color Then
                GetDC()
                oGridIndex.ForeColorMatrix(Row, Col) = Color
                oGridIndex.DrawCell(Row, Col, gDCIndex)
            End If
        Catch ex As Exception
            RaiseEvent SendErrorMsg("Sub RefreshFontColorIndex ", ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Exchange-grid version of RefreshFontColorIndex, drawing with gDCExChg.
    ''' </summary>
    Private Sub RefreshFontColorExchange(ByVal Row As Single, ByVal Col As Single, ByVal Color As System.Drawing.Color)
        Try
            If oGridExChg.ForeColorMatrix(Row, Col) <> Color Then
                GetDC()
                oGridExChg.ForeColorMatrix(Row, Col) = Color
                oGridExChg.DrawCell(Row, Col, gDCExChg)
            End If
        Catch ex As Exception
            RaiseEvent SendErrorMsg("Sub RefreshFontColorExchange ", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Commodity-grid version of RefreshFontColorIndex, drawing with gDCComm.
    ''' </summary>
    Private Sub RefreshFontColorCommod(ByVal Row As Single, ByVal Col As Single, ByVal Color As System.Drawing.Color)
        Try
            If oGridComm.ForeColorMatrix(Row, Col) <> Color Then
                GetDC()
                oGridComm.ForeColorMatrix(Row, Col) = Color
                oGridComm.DrawCell(Row, Col, gDCComm)
            End If
        Catch ex As Exception
            RaiseEvent SendErrorMsg("Sub RefreshFontColorCommod ", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' These strings only set column minimum widths and are never displayed; a longer sample gives
    ''' a wider minimum. Index 0 is blank because column 0 is never sized.
    ''' </summary>
    Private Sub SetArrTextColWidth()
        Try
            'Index
            arrTextColIndex(0) = ""
            arrTextColIndex(1) = "FOREIG"
            arrTextColIndex(2) = "0,000.000"
            arrTextColIndex(3) = "0,000.000"
            arrTextColIndex(4) = "0,000.000"
            arrTextColIndex(5) = "0,000.000"
            arrTextColIndex(6) = "0,000.000"
            arrTextColIndex(7) = "00.000"
            arrTextColIndex(8) = "0.000%"
            arrTextColIndex(9) = "2008-00-00"
            arrTextColIndex(10) = "Bank Holiday"
            arrTextColIndex(11) = "www.quoteinfo.example"
            'ExChg
            arrTextColExChg(0) = ""
            arrTextColExChg(1) = "FOREIGN"
            arrTextColExChg(2) = "0,000.0000"
            arrTextColExChg(3) = "0,000.0000"
            arrTextColExChg(4) = "0,000.0000"
            arrTextColExChg(5) = "0,000.0000"
            arrTextColExChg(6) = "0,000.0000"
            arrTextColExChg(7) = "00.0000"
            arrTextColExChg(8) = "00.0000%"
            arrTextColExChg(9) = "2008-00-00"
            arrTextColExChg(10) = "Bank Holiday"
            arrTextColExChg(11) = "www.quoteinfo.example"
            'Comm
            arrTextColComm(0) = ""
            arrTextColComm(1) = "FOREIGN"
            arrTextColComm(2) = "0,000.0000"
            arrTextColComm(3) = "0,000.0000"
            arrTextColComm(4) = "0,000.0000"
            arrTextColComm(5) = "0,000.0000"
            arrTextColComm(6) = "0,000.0000"
            arrTextColComm(7) = "00.0000"
            arrTextColComm(8) = "00.0000%"
            arrTextColComm(9) = "2008-00-00"
            arrTextColComm(10) = "Bank Holiday"
            arrTextColComm(11) = "www.quoteinfo.example"
        Catch ex As Exception
            RaiseEvent SendErrorMsg("Sub SetArrTextColWidth ", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Creates the eleven columns in each grid, with starting widths from PictureBox1's width for
    ''' all three; ReSizePictureBox later resizes each grid by its own box.
    ''' </summary>
    Private Sub DrawHeadTable()
        Dim iCol As Single

        Try
            'Draw Column Head
            For iCol = 1 To arrColName.Length - 1
                oGridIndex.AddColumn(arrColName(iCol), Round(arrColWidth(iCol) * PictureBox1.Width / 100))
                oGridExChg.AddColumn(arrColName(iCol), Round(arrColWidth(iCol) * PictureBox1.Width / 100))
                oGridComm.AddColumn(arrColName(iCol), Round(arrColWidth(iCol) * PictureBox1.Width / 100))
            Next
            ' The grids' own column header is hidden, because the header is drawn as data row 1 by
            ' SetHeadTableFormat.
            oGridIndex.ColumnHeaderVisible = False
            oGridExChg.ColumnHeaderVisible = False
            oGridComm.ColumnHeaderVisible = False
        Catch ex As Exception
            RaiseEvent SendErrorMsg("Sub DrawHeadTable ", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' One-time setup the host must call; later calls do nothing but repaint the visible box. The
    ''' steps in order are: Graphics, columns, header row, z-order, web requests, colors and fonts,
    ''' sample texts, minimum widths, and finally the resize that needs those widths.
    ''' </summary>
    Public Sub LoadControl()
        Try
            If bLoaded = False Then
                GetDC()
                DrawHeadTable()
                'Change Paint sequence
                SetHeadTableFormat()
                Select Case m_ForeignType
                    Case ForeignType.ForeignIndex
                        PictureBox3.SendToBack()
                        PictureBox2.SendToBack()
                        PictureBox1.BringToFront()
                    Case ForeignType.ForeignExchange
                        PictureBox3.SendToBack()
                        PictureBox2.BringToFront()
                        PictureBox1.SendToBack()
                    Case ForeignType.Commod
                        PictureBox3.BringToFront()
                        PictureBox2.SendToBack()
                        PictureBox1.SendToBack()
                End Select

                ' Requests only start here; the data arrives later, in the completion handlers.
                GetWebService()             'Get Data From Web Service Foreign Index,Foreign ExChange,Foreign Commod
                SetGridColor()              'Grid Color Image
                SetBgcolor()                'BackgroundColor
                SetFontSize()               'Font Size
                SetFontName()               'Font Name
                ' The sample texts must be set before SetMinColumnWidth measures them, and the
                ' minimum widths before ReSizePictureBox applies them.
                SetArrTextColWidth()        'SetTextWidth
                SetMinColumnWidth()         'SetMininumWidth
                ReSizePictureBox()          'Resize Picture Box
            End If
        Catch ex As Exception
            RaiseEvent SendErrorMsg("Sub LoadControl ", ex.Message)
        Finally
            ' Even if setup fails partway, the control counts as loaded, so later setter calls and
            ' resizes act directly on whatever setup was done.
            bLoaded = True
            Select Case m_ForeignType
                Case ForeignType.ForeignIndex
                    PictureBox1.Refresh()
                Case ForeignType.ForeignExchange
                    PictureBox2.Refresh()
                Case ForeignType.Commod
                    PictureBox3.Refresh()
            End Select
        End Try
    End Sub

#End Region

#Region "PictureBox1"

    ''' <summary>
    ''' Double-click on a data row's Close or Chg cell; only the index table reacts, and only while
    ''' it is the selected type. OnMouseDown works as the hit test that sets RowSel and ColSel.
    ''' </summary>
    Private Sub PictureBox1_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PictureBox1.MouseDoubleClick
        Dim Col As Single, Row As Single
        Dim strText As String
        Try
            Select Case m_ForeignType
                Case ForeignType.ForeignIndex
                    If oGridIndex.OnMouseDown(e.X, e.Y) Then
                        Row = oGridIndex.RowSel     'RowNo1,ColNo1
                        Col = oGridIndex.ColSel
                        ' Row 1 is the header, so it raises nothing.
                        If Row > 1 Then
                            If Col = 6 OrElse Col = 7 Then
                                strText = oGridIndex.TextMatrix(CInt(Row), 1)
                                RaiseEvent DoubleClickColumn(strText, CInt(Row), CInt(Col))
                            End If
                        End If
                    End If

            End Select

        Catch ex As Exception
            RaiseEvent SendErrorMsg("Sub PictureBox1_MouseDoubleClick ", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Any press activates the host. After load, a hit on a cell opens the row's symbol; a data row
    ''' in column 1 also starts a drag.
    ''' </summary>
    Private Sub PictureBox1_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PictureBox1.MouseDown
        Dim Col As Single, Row As Single
        Try
            'active frm
            RaiseEvent Activated()
            ' Before the initial data arrives, only Activated is raised.
            If oGridIndex IsNot Nothing AndAlso FlagGetWsComplete Then
                If oGridIndex.OnMouseDown(e.X, e.Y) Then
                    Row = oGridIndex.RowSel     'RowNo1,ColNo1
                    Col = oGridIndex.ColSel
                    If oGridIndex IsNot Nothing Then
                        ' The header row, or a row whose symbol is exactly "Enter", sends an empty
                        ' string to OpenWith, so the host can clear its selection.
                        If oGridIndex.TextMatrix(CInt(Row), 1) <> "Enter" AndAlso Row > 1 Then
                            RaiseEvent OpenWith(oGridIndex.TextMatrix(CInt(Row), 1))
                        Else
                            RaiseEvent OpenWith("")
                        End If
                    End If
                    ' A drag starts only from a non-empty symbol cell, and a cell reading "enter"
                    ' in any case starts none.
                    If Row > 1 AndAlso Col = 1 Then
                        'Start Drag And Drop
                        If oGridIndex IsNot Nothing Then
                            If oGridIndex.TextMatrix(CInt(Row), CInt(Col)) <> "" Then
                                If oGridIndex.TextMatrix(CInt(Row), CInt(Col)).ToLower = "enter" Then
                                    'nothing
                                Else
                                    RaiseEvent Drag(oGridIndex.TextMatrix(CInt(Row), CInt(Col)), oGridIndex.ForeColorMatrix(CInt(Row), CInt(Col)))

                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            RaiseEvent SendErrorMsg("Sub PictureBox1_MouseDown ", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Every move is passed to the grid for hover tracking; oGridIndex_MouseOver and
    ''' oGridIndex_MouseLeave handle the grid's hover events.
    ''' </summary>
    Private Sub PictureBox1_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PictureBox1.MouseMove
        If oGridIndex IsNot Nothing Then
            oGridIndex.OnMouseOver(e.X, e.Y)
        End If
    End Sub

    ''' <summary>
    ''' A release over a non-empty Reference cell of a data row opens its trimmed text through
    ''' OpenReference, but only while the index table is selected.
    ''' </summary>
    Private Sub PictureBox1_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PictureBox1.MouseUp
        Dim Col As Single, Row As Single
        Dim strText As String
        Try
            If oGridIndex.OnMouseDown(e.X, e.Y) Then
                Select Case m_ForeignType
                    Case ForeignType.ForeignIndex
                        If oGridIndex.OnMouseDown(e.X, e.Y) Then
                            Row = oGridIndex.RowSel     'RowNo1,ColNo1
                            Col = oGridIndex.ColSel
                            If Row > 1 Then
                                If Col = 11 Then
                                    If oGridIndex.TextMatrix(CInt(Row), CInt(Col)) <> "" Then
                                        'GetText
                                        strText = oGridIndex.TextMatrix(CInt(Row), CInt(Col))
                                        'Open Reference Http
                                        RaiseEvent OpenReference(Trim(strText))
                                    End If
                                End If
                            End If
                        End If

                End Select
            End If
        Catch ex As Exception
            RaiseEvent SendErrorMsg("Sub PictureBox1_MouseUp ", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Draws the whole index grid onto the paint Graphics; DrawCell calls elsewhere only touch
    ''' single cells between full repaints.
    ''' </summary>
    Private Sub PictureBox1_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles PictureBox1.Paint
        If oGridIndex IsNot Nothing Then
            oGridIndex.DrawColumns(e.Graphics)
            oGridIndex.DrawRows(e.Graphics)
        End If
    End Sub

    ''' <summary>
    ''' After load, any resize recomputes the column widths of all three grids, retakes the Graphics
    ''' for the new handle size and repaints this box.
    ''' </summary>
    Private Sub PictureBox1_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles PictureBox1.Resize
        Try
            If bLoaded Then
                ReSizePictureBox()
                GetDC()
                PictureBox1.Refresh()
            End If
        Catch ex As Exception
            RaiseEvent SendErrorMsg("Sub PictureBox1_Resize ", ex.Message)
        End Try
    End Sub
#End Region

#Region "New"
    ''' <summary>
    ''' The three grids are created right after InitializeComponent, and the null checks in the
    ''' paint and mouse handlers cover events raised before that point.
    ''' </summary>
    Public Sub New()
        ' This call is required by the Windows Form Designer.
        Try
            InitializeComponent()

            oGridIndex = New clsGridList.clsGridList
            oGridExChg = New clsGridList.clsGridList
            oGridComm = New clsGridList.clsGridList

        Catch ex As Exception
            RaiseEvent SendErrorMsg("Sub New ", ex.Message)
        End Try
    End Sub

#End Region

#Region "PictureBox2"
    ''' <summary>
    ''' Exchange version of the double-click handler: Close or Chg of a data row raises
    ''' DoubleClickColumn while the exchange table is selected.
    ''' </summary>
    Private Sub PictureBox2_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PictureBox2.MouseDoubleClick
        Dim Col As Single, Row As Single
        Dim strText As String
        Try
            Select Case m_ForeignType
                Case ForeignType.ForeignExchange
                    If oGridExChg.OnMouseDown(e.X, e.Y) Then
                        Row = oGridExChg.RowSel     'RowNo1,ColNo1
                        Col = oGridExChg.ColSel
                        If Row > 1 Then
                            If Col = 6 OrElse Col = 7 Then
                                strText = oGridExChg.TextMatrix(CInt(Row), 1)
                                RaiseEvent DoubleClickColumn(strText, CInt(Row), CInt(Col))
                            End If
                        End If
                    End If
            End Select
        Catch ex As Exception
            RaiseEvent SendErrorMsg("Sub PictureBox2_MouseDoubleClick ", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Exchange version of the mouse-down handler. Column-1 text is trimmed for the "Enter" test
    ''' before OpenWith, but the untrimmed text, including PaintGrid's leading space, goes out with
    ''' OpenWith and Drag.
    ''' </summary>
    Private Sub PictureBox2_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PictureBox2.MouseDown
        Dim Col As Single, Row As Single
        Try
            'active frm
            RaiseEvent Activated()
            If oGridExChg IsNot Nothing AndAlso FlagGetWsComplete Then
                If oGridExChg.OnMouseDown(e.X, e.Y) Then
                    Row = oGridExChg.RowSel     'RowNo1,ColNo1
                    Col = oGridExChg.ColSel
                    If oGridExChg IsNot Nothing Then
                        If Trim(oGridExChg.TextMatrix(CInt(Row), 1)) <> "Enter" AndAlso Row > 1 Then
                            RaiseEvent OpenWith(oGridExChg.TextMatrix(CInt(Row), 1))
                        Else
                            RaiseEvent OpenWith("")
                        End If
                    End If
                    If Row > 1 AndAlso Col = 1 Then
                        If oGridExChg IsNot Nothing Then
                            If oGridExChg.TextMatrix(CInt(Row), CInt(Col)) <> "" Then
                                If oGridExChg.TextMatrix(CInt(Row), CInt(Col)) = "Enter" Then
                                    'nothing
                                Else
                                    RaiseEvent Drag(oGridExChg.TextMatrix(CInt(Row), CInt(Col)), oGridExChg.ForeColorMatrix(CInt(Row), CInt(Col)))

                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            RaiseEvent SendErrorMsg("Sub PictureBox2_MouseDown ", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Passes moves to the exchange grid for hover tracking.
    ''' </summary>
    Private Sub PictureBox2_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PictureBox2.MouseMove
        If oGridExChg IsNot Nothing Then
            oGridExChg.OnMouseOver(e.X, e.Y)
        End If
    End Sub

    ''' <summary>
    ''' A release over a non-empty Reference cell opens its text untrimmed, while the exchange table
    ''' is selected.
    ''' </summary>
    Private Sub PictureBox2_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PictureBox2.MouseUp
        Dim Col As Single, Row As Single
        Dim strText As String
        Try
            Select Case m_ForeignType
                Case ForeignType.ForeignExchange
                    If oGridExChg.OnMouseDown(e.X, e.Y) Then
                        Row = oGridExChg.RowSel     'RowNo1,ColNo1
                        Col = oGridExChg.ColSel
                        If Row > 1 Then
                            If Col = 11 Then
                                If oGridExChg.TextMatrix(CInt(Row), CInt(Col)) <> "" Then
                                    'GetText
                                    strText = oGridExChg.TextMatrix(CInt(Row), CInt(Col))
                                    'Open Reference Http
                                    RaiseEvent OpenReference(strText)
                                End If
                            End If
                        End If
                    End If
            End Select
        Catch ex As Exception
            RaiseEvent SendErrorMsg("Sub PictureBox2_MouseUp ", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Full repaint of the exchange grid.
    ''' </summary>
    Private Sub PictureBox2_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles PictureBox2.Paint
        If oGridExChg IsNot Nothing Then
            oGridExChg.DrawColumns(e.Graphics)
            oGridExChg.DrawRows(e.Graphics)
        End If
    End Sub

    ''' <summary>
    ''' Commodity version of the double-click handler on the Close or Chg cell.
    ''' </summary>
    Private Sub PictureBox3_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PictureBox3.MouseDoubleClick
        Dim Col As Single, Row As Single

        Dim strText As String
        Try
            Select Case m_ForeignType
                Case ForeignType.Commod
                    If oGridComm.OnMouseDown(e.X, e.Y) Then
                        Row = oGridComm.RowSel     'RowNo1,ColNo1
                        Col = oGridComm.ColSel
                        If Row > 1 Then
                            If Col = 6 OrElse Col = 7 Then
                                strText = oGridComm.TextMatrix(CInt(Row), 1)
                                RaiseEvent DoubleClickColumn(strText, CInt(Row), CInt(Col))
                            End If
                        End If
                    End If
            End Select
        Catch ex As Exception
            RaiseEvent SendErrorMsg("Sub PictureBox3_MouseDoubleClick ", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Commodity version of the mouse-down handler; it trims column 1 for the "Enter" test before
    ''' OpenWith.
    ''' </summary>
    Private Sub PictureBox3_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PictureBox3.MouseDown
        Dim Col As Single, Row As Single
        Try
            'active frm
            RaiseEvent Activated()
            If oGridComm IsNot Nothing AndAlso FlagGetWsComplete Then
                If oGridComm.OnMouseDown(e.X, e.Y) Then
                    Row = oGridComm.RowSel     'RowNo1,ColNo1
                    Col = oGridComm.ColSel
                    If oGridComm IsNot Nothing Then
                        If Trim(oGridComm.TextMatrix(CInt(Row), 1)) <> "Enter" AndAlso Row > 1 Then
                            RaiseEvent OpenWith(oGridComm.TextMatrix(CInt(Row), 1))
                        Else
                            RaiseEvent OpenWith("")
                        End If
                    End If
                    If Row > 1 AndAlso Col = 1 Then
                        If oGridComm IsNot Nothing Then
                            If oGridComm.TextMatrix(CInt(Row), CInt(Col)) <> "" Then
                                If oGridComm.TextMatrix(CInt(Row), CInt(Col)) = "Enter" Then
                                    'nothing
                                Else
                                    RaiseEvent Drag(oGridComm.TextMatrix(CInt(Row), CInt(Col)), oGridComm.ForeColorMatrix(CInt(Row), CInt(Col)))

                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            RaiseEvent SendErrorMsg("Sub PictureBox3_MouseDown ", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Passes moves to the commodity grid for hover tracking.
    ''' </summary>
    Private Sub PictureBox3_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PictureBox3.MouseMove
        If oGridComm IsNot Nothing Then
            oGridComm.OnMouseOver(e.X, e.Y)
        End If
    End Sub

    ''' <summary>
    ''' A release over a non-empty Reference cell opens its text while the commodity table is
    ''' selected.
    ''' </summary>
    Private Sub PictureBox3_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PictureBox3.MouseUp
        Dim Col As Single, Row As Single
        Dim strText As String
        Try
            Select Case m_ForeignType
                Case ForeignType.Commod
                    If oGridComm.OnMouseDown(e.X, e.Y) Then
                        Row = oGridComm.RowSel     'RowNo1,ColNo1
                        Col = oGridComm.ColSel
                        If Row > 1 Then
                            If Col = 11 AndAlso oGridComm.TextMatrix(CInt(Row), CInt(Col)) <> "" Then
                                'GetText
                                strText = oGridComm.TextMatrix(CInt(Row), CInt(Col))
                                'Open Reference Http
                                RaiseEvent OpenReference(strText)
                            End If
                        End If
                    End If
            End Select
        Catch ex As Exception
            RaiseEvent SendErrorMsg("Sub PictureBox3_MouseUp ", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Full repaint of the commodity grid.
    ''' </summary>
    Private Sub PictureBox3_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles PictureBox3.Paint
        If oGridComm IsNot Nothing Then
            oGridComm.DrawColumns(e.Graphics)
            oGridComm.DrawRows(e.Graphics)
        End If
    End Sub

    ''' <summary>
    ''' Same as PictureBox1_Resize: all three grids are resized, and only this box repaints.
    ''' </summary>
    Private Sub PictureBox2_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles PictureBox2.Resize
        Try
            If bLoaded Then
                ReSizePictureBox()
                GetDC()
                PictureBox2.Refresh()
            End If
        Catch ex As Exception
            RaiseEvent SendErrorMsg("Sub PictureBox2_Resize ", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Same as PictureBox1_Resize, repainting PictureBox3.
    ''' </summary>
    Private Sub PictureBox3_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles PictureBox3.Resize
        Try
            If bLoaded Then
                ReSizePictureBox()
                GetDC()
                PictureBox3.Refresh()
            End If
        Catch ex As Exception
            RaiseEvent SendErrorMsg("Sub PictureBox3_Resize ", ex.Message)
        End Try
    End Sub


#End Region

#Region "Use Sub Web Service Foreign"
    '--------------------Connect Web Service----------------
    Private Sub wsIndex_ReturnValueCompleted(ByVal sender As Object, ByVal e As OnlineAsset.Libraries.WebService.wsRef.ReturnValueCompletedEventArgs) Handles wsIndex.ReturnValueCompleted
        Dim Result As String
        Dim ArrStr1(), ArrStr() As String
        Dim iRow As Byte
        Dim Symbol As clsSymbol
        Dim ex1, ex2, ex3 As Exception

        Try
            ' Each reply replaces oListIndex with a new list. The reply has records separated by
            ' "|" and fields by ";": symbol, Prev, Open, High, Low, Close, Chg, PChg, date, name,
            ' then optional Reference and Holiday.
            oListIndex = New clsListOfSymbols
            oListIndex.Symbols.Clear()
            Result = e.Result()
            If Result <> "" Then
                ' An empty reply leaves the new list empty, so PaintGrid adds no index rows.
                ArrStr1 = Result.Split("|")
                For iRow = 0 To UBound(ArrStr1)
                    ' The test reads element 0, not the current record, so an empty first element
                    ' skips every record.
                    If ArrStr1(0) <> "" Then
                        ArrStr = ArrStr1(iRow).Split(";")
                        ' Records with an empty symbol, such as the empty piece after a trailing
                        ' "|", are skipped.
                        If ArrStr(0) <> "" Then
                            Symbol = New clsSymbol
                            With Symbol
                                .Symbol = ArrStr(0)     'Symbol
                                .Prev = ChkVal(ArrStr(1))
                                .Open = ChkVal(ArrStr(2))
                                .High = ChkVal(ArrStr(3))
                                .Low = ChkVal(ArrStr(4))
                                .Close = ChkVal(ArrStr(5))
                                .Chg = ChkVal(ArrStr(6))
                                .PChg = ChkVal(ArrStr(7))
                                ' The date is read day-first through oGlobalCulture and stored as
                                ' yyyy-MM-dd; text that is not a date is kept unchanged.
                                .Time = NormalizeFormatDate(ArrStr(8))
                                .Name = ArrStr(9)
                                'AmendForGetDataHoliday 14/09/2008
                                Try
                                    .Ref = ArrStr(10)
                                Catch ex1
                                End Try
                                Try
                                    .Holiday = ArrStr(11)
                                Catch ex2
                                End Try
                            End With
                            oListIndex.Symbols.Add(Symbol)
                            Symbol = Nothing
                        End If
                    End If
                Next
            End If
        Catch ex3
            ' A record with fewer than ten fields throws and ends parsing here, keeping the
            ' symbols already added.
            RaiseEvent SendErrorMsg("Sub wsIndex_ReturnValueCompleted ", ex3.Message)
        Finally
            ' Runs whether parsing succeeded or not, so the table never stays waiting and
            ' AddDataToGrid can still finish the load.
            FlagGetIndex = True
            AddDataToGrid()
        End Try
    End Sub

    ''' <summary>
    ''' Called by each completion. The grids are filled only once no table still waits for a reply:
    ''' with all three authorized, the first two completions only repaint, and the last one builds
    ''' and colors the rows.
    ''' </summary>
    Private Sub AddDataToGrid()
        Try
            If FlagGetIndex AndAlso FlagGetExChg AndAlso FlagGetComm Then
                PaintGrid()
                SetFontColor()
            End If
        Catch ex As Exception
            RaiseEvent SendErrorMsg("Sub AddDataToGrid ", ex.Message)
        Finally
            ' Before load, nothing is repainted and FlagGetWsComplete is not set here.
            If bLoaded Then
                Select Case m_ForeignType
                    Case ForeignType.ForeignIndex
                        PictureBox3.SendToBack()
                        PictureBox2.SendToBack()
                        PictureBox1.BringToFront()
                        PictureBox3.Refresh()
                        PictureBox2.Refresh()
                        PictureBox1.Refresh()
                    Case ForeignType.ForeignExchange
                        PictureBox3.SendToBack()
                        PictureBox1.SendToBack()
                        PictureBox2.BringToFront()
                        PictureBox1.Refresh()
                        PictureBox3.Refresh()
                        PictureBox2.Refresh()
                    Case ForeignType.Commod
                        PictureBox2.SendToBack()
                        PictureBox1.SendToBack()
                        PictureBox3.BringToFront()
                        PictureBox1.Refresh()
                        PictureBox2.Refresh()
                        PictureBox3.Refresh()
                End Select
                ' This is the only place FlagGetWsComplete becomes True, so DataIn and the
                ' mouse-down hit tests start working from this point.
                If FlagGetIndex AndAlso FlagGetExChg AndAlso FlagGetComm Then
                    FlagGetWsComplete = True
                    RaiseEvent LoadComplete("", "")
                End If
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Exchange version of the completion handler; same record and field layout, filling
    ''' oListExChg.
    ''' </summary>
    Private Sub wsExChg_ReturnValueCompleted(ByVal sender As Object, ByVal e As OnlineAsset.Libraries.WebService.wsRef.ReturnValueCompletedEventArgs) Handles wsExChg.ReturnValueCompleted
        Dim Result As String
        Dim ArrStr(), ArrStr1() As String
        Dim iRow As Byte
        Dim Symbol As clsSymbol
        Dim ex1, ex2, ex3 As Exception

        Try
            oListExChg = New clsListOfSymbols
            oListExChg.Symbols.Clear()
            Result = e.Result()
            If Result <> "" Then
                ArrStr1 = Result.Split("|")
                For iRow = 0 To UBound(ArrStr1)
                    If ArrStr1(0) <> "" Then
                        ArrStr = ArrStr1(iRow).Split(";")
                        If ArrStr(0) <> "" Then
                            Symbol = New clsSymbol
                            With Symbol
                                .Symbol = ArrStr(0)     'Symbol
                                .Prev = ChkVal(ArrStr(1))
                                .Open = ChkVal(ArrStr(2))
                                .High = ChkVal(ArrStr(3))
                                .Low = ChkVal(ArrStr(4))
                                .Close = ChkVal(ArrStr(5))
                                .Chg = ChkVal(ArrStr(6))
                                .PChg = ChkVal(ArrStr(7))
                                .Time = NormalizeFormatDate(ArrStr(8))
                                .Name = ArrStr(9)
                                Try
                                    .Ref = ArrStr(10)
                                Catch ex1
                                End Try
                                Try
                                    .Holiday = ArrStr(11)
                                Catch ex2
                                End Try
                            End With
                            oListExChg.Symbols.Add(Symbol)
                            Symbol = Nothing
                        End If
                    End If
                Next
            End If
        Catch ex3
            RaiseEvent SendErrorMsg("Sub wsExChg_ReturnValueCompleted ", ex3.Message)
        Finally
            ' Set in Finally so a failed exchange reply cannot keep the other tables' data from
            ' being painted.
            FlagGetExChg = True
            AddDataToGrid()
        End Try
    End Sub

    ''' <summary>
    ''' Commodity version of the completion handler; same record and field layout, filling
    ''' oListComm.
    ''' </summary>
    Private Sub wsComm_ReturnValueCompleted(ByVal sender As Object, ByVal e As OnlineAsset.Libraries.WebService.wsRef.ReturnValueCompletedEventArgs) Handles wsComm.ReturnValueCompleted
        Dim Result As String
        Dim ArrStr(), ArrStr1() As String
        Dim iRow As Byte
        Dim Symbol As clsSymbol
        Dim ex1, ex2, ex3 As Exception

        Try
            oListComm = New clsListOfSymbols
            oListComm.Symbols.Clear()
            Result = e.Result()
            If Result <> "" Then
                ArrStr1 = Result.Split("|")
                For iRow = 0 To UBound(ArrStr1)
                    If ArrStr1(0) <> "" Then
                        ArrStr = ArrStr1(iRow).Split(";")
                        If ArrStr(0) <> "" Then
                            Symbol = New clsSymbol
                            With Symbol
                                .Symbol = ArrStr(0)     'Symbol
                                .Prev = ChkVal(ArrStr(1))
                                .Open = ChkVal(ArrStr(2))
                                .High = ChkVal(ArrStr(3))
                                .Low = ChkVal(ArrStr(4))
                                .Close = ChkVal(ArrStr(5))
                                .Chg = ChkVal(ArrStr(6))
                                .PChg = ChkVal(ArrStr(7))
                                .Time = NormalizeFormatDate(ArrStr(8))
                                .Name = ArrStr(9)
                                Try
                                    .Ref = ArrStr(10)
                                Catch ex1
                                End Try
                                Try
                                    .Holiday = ArrStr(11)
                                Catch ex2
                                End Try

                            End With
                            oListComm.Symbols.Add(Symbol)
                            Symbol = Nothing
                        End If
                    End If
                Next
            End If
        Catch ex3
            RaiseEvent SendErrorMsg("Sub wsComm_ReturnValueCompleted ", ex3.Message)
        Finally
            ' Set in Finally, as in the other two handlers.
            FlagGetComm = True
            AddDataToGrid()
        End Try
    End Sub

    ''' <summary>
    ''' Looks up the name of a trimmed symbol in the list of the selected table; with duplicate
    ''' symbols, the last one wins, and an unknown symbol gives an empty string. Its only callers
    ''' are the hover handlers, whose Catch reports a failure if the list was never filled.
    ''' </summary>
    Private Function GetSymbolName(ByVal Symbol As String) As String
        Dim strSymbolName As String = ""
        If Symbol <> "" Then
            Select Case m_ForeignType
                Case ForeignType.ForeignIndex
                    For Each oSymbol As clsSymbol In oListIndex.Symbols
                        If oSymbol.Symbol = Trim(Symbol) Then
                            strSymbolName = oSymbol.Name
                        End If
                    Next

                Case ForeignType.ForeignExchange
                    For Each oSymbol As clsSymbol In oListExChg.Symbols
                        If oSymbol.Symbol = Trim(Symbol) Then
                            strSymbolName = oSymbol.Name
                        End If
                    Next
                Case ForeignType.Commod
                    For Each oSymbol As clsSymbol In oListComm.Symbols
                        If oSymbol.Symbol = Trim(Symbol) Then
                            strSymbolName = oSymbol.Name
                        End If
                    Next
            End Select
        End If

        Return strSymbolName
    End Function

    ''' <summary>
    ''' Ends a hover on the index grid. ToolTip1.Active serves as a flag that a hover is in
    ''' progress: MouseOver sets it in its Finally and this handler clears it in its own, so each
    ''' enter and leave is handled once.
    ''' </summary>
    Private Sub oGridIndex_MouseLeave(ByVal Row As Long, ByVal Col As Long) Handles oGridIndex.MouseLeave
        Try
            ' A leave without a handled hover is ignored.
            If ToolTip1.Active = False Then Exit Sub

            RaiseEvent MouseLeaveColumn(False)
            ' Leaving a symbol cell clears the tooltip text, and the Close and Reference cells
            ' only restore the cursor.
            If Row > 1 AndAlso Col = 1 AndAlso m_ForeignType = ForeignType.ForeignIndex Then

                ToolTip1.Active = False
                ToolTip1.SetToolTip(Me.PictureBox1, "")
                PictureBox1.Cursor = Cursors.Default
                Exit Sub

            ElseIf Row > 1 AndAlso Col = 6 AndAlso m_ForeignType = ForeignType.ForeignIndex Then

                PictureBox1.Cursor = Cursors.Default

                Exit Sub
            ElseIf Row > 1 AndAlso Col = 11 AndAlso m_ForeignType = ForeignType.ForeignIndex Then
                PictureBox1.Cursor = Cursors.Default
                Exit Sub
            End If

        Catch ex As Exception
            RaiseEvent SendErrorMsg("Sub oGridIndex_MouseLeave ", ex.Message)
        Finally
            ' Always cleared, so the next MouseOver is handled again.
            ToolTip1.Active = False
        End Try

    End Sub

    ''' <summary>
    ''' Starts a hover on the index grid. It is handled once per hover, because the Finally sets
    ''' ToolTip1.Active and the early exit then ignores further moves until MouseLeave clears it.
    ''' </summary>
    Private Sub oGridIndex_MouseOver(ByVal Row As Long, ByVal Col As Long, ByVal x As Single, ByVal y As Single) Handles oGridIndex.MouseOver
        Try
            If ToolTip1.Active Then Exit Sub

            Dim strSymbolName As String = ""

            ' Header names and text cells raise MouseOverColumn: hovering the "Chg" header raises
            ' it with "Chg", while hovering a numeric price raises nothing.
            If oGridIndex.TextMatrix(Row, Col) <> "" AndAlso Not IsNumeric(oGridIndex.TextMatrix(Row, Col)) Then
                RaiseEvent MouseOverColumn(oGridIndex.TextMatrix(Row, Col))
            End If

            ' Symbol cells show the full name from the loaded list as a tooltip, but only while
            ' tooltips are on and the index table is selected.
            If Row > 1 AndAlso Col = 1 AndAlso m_ForeignType = ForeignType.ForeignIndex Then

                If m_ToolTip Then

                    strSymbolName = GetSymbolName(oGridIndex.TextMatrix(Row, 1))
                    Me.ToolTip1.SetToolTip(Me.PictureBox1, strSymbolName)
                    ToolTip1.Active = True
                    PictureBox1.Cursor = Cursors.Hand 'AmendShow
                End If
                Exit Sub

            ElseIf Row > 1 AndAlso Col = 6 AndAlso m_ForeignType = ForeignType.ForeignIndex Then

                PictureBox1.Cursor = Cursors.Hand
                Exit Sub
            ElseIf Row > 1 AndAlso Col = 11 AndAlso m_ForeignType = ForeignType.ForeignIndex Then
                If oGridIndex.TextMatrix(Row, Col) <> "" Then
                    PictureBox1.Cursor = Cursors.Hand
                End If
                Exit Sub
            End If

        Catch ex As Exception
            RaiseEvent SendErrorMsg("Sub oGridIndex_MouseOver ", ex.Message)
        Finally
            ' Set even when no tooltip text was assigned, which keeps moves inside the same cell
            ' from running this handler again.
            ToolTip1.Active = True
        End Try
    End Sub

    ''' <summary>
    ''' Exchange version of the hover-end handler; the Reference cell restores the cursor only when
    ''' it holds text.
    ''' </summary>
    Private Sub oGridExChg_MouseLeave(ByVal Row As Long, ByVal Col As Long) Handles oGridExChg.MouseLeave
        Try
            If ToolTip1.Active = False Then Exit Sub

            RaiseEvent MouseLeaveColumn(False)
            If Row > 1 AndAlso Col = 1 AndAlso m_ForeignType = ForeignType.ForeignExchange Then
                ToolTip1.Active = False
                ToolTip1.SetToolTip(Me.PictureBox2, "")
                PictureBox2.Cursor = Cursors.Default

                Exit Sub
            ElseIf Row > 1 AndAlso Col = 6 AndAlso m_ForeignType = ForeignType.ForeignExchange Then
                PictureBox2.Cursor = Cursors.Default
                Exit Sub
            ElseIf Row > 1 AndAlso Col = 11 AndAlso m_ForeignType = ForeignType.ForeignExchange Then
                If oGridExChg.TextMatrix(Row, Col) <> "" Then

                    PictureBox2.Cursor = Cursors.Default
                End If
                Exit Sub
            End If

        Catch ex As Exception
            RaiseEvent SendErrorMsg("Sub oGridExChg_MouseLeave ", ex.Message)
        Finally
            ToolTip1.Active = False
        End Try

    End Sub

    ''' <summary>
    ''' Exchange version of the hover-start handler, with the same flag use of ToolTip1.Active.
    ''' </summary>
    Private Sub oGridExChg_MouseOver(ByVal Row As Long, ByVal Col As Long, ByVal x As Single, ByVal y As Single) Handles oGridExChg.MouseOver
        Try
            If ToolTip1.Active Then Exit Sub

            Dim strSymbolName As String = ""

            If oGridExChg.TextMatrix(Row, Col) <> "" AndAlso Not IsNumeric(oGridExChg.TextMatrix(Row, Col)) Then
                RaiseEvent MouseOverColumn(oGridExChg.TextMatrix(Row, Col))
            End If


            If Row > 1 AndAlso Col = 1 AndAlso m_ForeignType = ForeignType.ForeignExchange Then

                If m_ToolTip Then
                    strSymbolName = GetSymbolName(oGridExChg.TextMatrix(Row, 1))
                    ToolTip1.SetToolTip(Me.PictureBox2, strSymbolName)
                    ToolTip1.Active = True
                    PictureBox2.Cursor = Cursors.Hand 'AmendShow
                End If
                Exit Sub
            ElseIf Row > 1 AndAlso Col = 6 AndAlso m_ForeignType = ForeignType.ForeignExchange Then

                PictureBox2.Cursor = Cursors.Hand 'AmendShow
                Exit Sub
            ElseIf Row > 1 AndAlso Col = 11 AndAlso m_ForeignType = ForeignType.ForeignExchange Then
                If oGridExChg.TextMatrix(Row, Col) <> "" Then

                    PictureBox2.Cursor = Cursors.Hand 'AmendShow
                End If
                Exit Sub
            End If

        Catch ex As Exception
            RaiseEvent SendErrorMsg("Sub oGridExChg_MouseOver ", ex.Message)
        Finally
            ToolTip1.Active = True
        End Try
    End Sub

    ''' <summary>
    ''' Commodity version of the hover-end handler.
    ''' </summary>
    Private Sub oGridComm_MouseLeave(ByVal Row As Long, ByVal Col As Long) Handles oGridComm.MouseLeave
        Try
            If ToolTip1.Active = False Then Exit Sub

            RaiseEvent MouseLeaveColumn(False)

            If Row > 1 AndAlso Col = 1 AndAlso m_ForeignType = ForeignType.Commod Then

                ToolTip1.Active = False
                ToolTip1.SetToolTip(Me.PictureBox3, "")
                PictureBox3.Cursor = Cursors.Default
                Exit Sub

            ElseIf Row > 1 AndAlso Col = 6 AndAlso m_ForeignType = ForeignType.Commod Then
                PictureBox3.Cursor = Cursors.Default
                Exit Sub
            ElseIf Row > 1 AndAlso Col = 11 AndAlso m_ForeignType = ForeignType.Commod Then
                If oGridComm.TextMatrix(Row, Col) <> "" Then
                    PictureBox3.Cursor = Cursors.Default
                End If
                Exit Sub
            End If

        Catch ex As Exception
            RaiseEvent SendErrorMsg("Sub oGridComm_MouseLeave ", ex.Message)
        Finally
            ToolTip1.Active = False
        End Try
    End Sub

    ''' <summary>
    ''' Commodity version of the hover-start handler.
    ''' </summary>
    Private Sub oGridComm_MouseOver(ByVal Row As Long, ByVal Col As Long, ByVal x As Single, ByVal y As Single) Handles oGridComm.MouseOver
        Try
            If ToolTip1.Active Then Exit Sub
            Dim strSymbolName As String = ""

            If oGridComm.TextMatrix(Row, Col) <> "" AndAlso Not IsNumeric(oGridComm.TextMatrix(Row, Col)) Then
                RaiseEvent MouseOverColumn(oGridComm.TextMatrix(Row, Col))
            End If
            If Row > 1 AndAlso Col = 1 AndAlso m_ForeignType = ForeignType.Commod Then

                If m_ToolTip Then
                    strSymbolName = GetSymbolName(oGridComm.TextMatrix(Row, 1))
                    ToolTip1.SetToolTip(Me.PictureBox3, strSymbolName)
                    ToolTip1.Active = True
                    PictureBox3.Cursor = Cursors.Hand 'AmendShow
                End If

                Exit Sub
            ElseIf Row > 1 AndAlso Col = 6 AndAlso m_ForeignType = ForeignType.Commod Then
                PictureBox3.Cursor = Cursors.Hand 'AmendShow
                Exit Sub
            ElseIf Row > 1 AndAlso Col = 11 AndAlso m_ForeignType = ForeignType.Commod Then
                If oGridComm.TextMatrix(Row, Col) <> "" Then
                    PictureBox3.Cursor = Cursors.Hand 'AmendShow
                End If
                Exit Sub
            End If

        Catch ex As Exception
            RaiseEvent SendErrorMsg("Sub oGridComm_MouseOver ", ex.Message)
        Finally
            ToolTip1.Active = True
        End Try
    End Sub


#End Region

    ''' <summary>
    ''' Load does no setup; grids, columns and data requests are created only when the host calls
    ''' LoadControl.
    ''' </summary>
    Private Sub wcForeign_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load

    End Sub
End Class
