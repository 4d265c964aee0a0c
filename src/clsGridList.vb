Namespace clsGridList

    ''' <summary>
    ''' Right draws text against the cell's right edge; every other value draws it from the left.
    ''' </summary>
    Public Enum TextAlign
        Left
        Right
    End Enum

    ''' <summary>
    ''' An owner-drawn grid. It keeps the text and look of each cell and draws them on a Graphics
    ''' it is handed. Rows and columns are numbered from 1.
    ''' </summary>
    Public Class clsGridList

        Public Event MouseLeave(ByVal Row As Long, ByVal Col As Long)
        Public Event MouseOver(ByVal Row As Long, ByVal Col As Long, ByVal x As Single, ByVal y As Single)

        ''' <summary>
        ''' An Empty colour is resolved only when drawn: the fore colour becomes black and the back
        ''' colour becomes the grid's BackColor.
        ''' </summary>
        Private Class clsCell
            Public Text As String = ""
            Public ForeColor As Color = Color.Empty
            Public BackColor As Color = Color.Empty
            Public Bold As Boolean
            Public Underline As Boolean
            Public Align As TextAlign = TextAlign.Left
            Public FormatString As String = ""
        End Class

        ''' <summary>
        ''' AddColumn keeps m_ColName and m_ColWidth in step, so the same index is the same column.
        ''' Each row's array may be shorter than the column count; Cell lengthens it on demand.
        ''' </summary>
        Private m_ColName As New List(Of String)
        Private m_ColWidth As New List(Of Single)
        Private m_Rows As New List(Of clsCell())
        Private m_FontName As String
        Private m_FontSize As Single
        Private m_Font As New Font(FontFamily.GenericSansSerif, 8.25)
        Private m_RowOver, m_ColOver As Integer      'Cell under the pointer, 0 for none

        ''' <summary>
        ''' When False, DrawColumns draws nothing and row 1 is at the top.
        ''' </summary>
        Public ColumnHeaderVisible As Boolean = True
        Public BackColor As Color = Color.White
        Public Border As Boolean
        Public BorderColor As Color = Color.Gray
        ''' <summary>
        ''' Graphics kept for later redraws, such as the end of a flash; the grid does not assign it
        ''' itself.
        ''' </summary>
        Public gDC As Graphics
        ''' <summary>
        ''' Set by OnMouseDown on a hit; a miss leaves the last values.
        ''' </summary>
        Public RowSel As Integer
        Public ColSel As Integer

        Public Sub AddColumn(ByVal Name As String, ByVal Width As Single)
            m_ColName.Add(Name)
            m_ColWidth.Add(Width)
        End Sub

        ''' <summary>
        ''' Col is 1-based; a column not yet added makes the List index throw.
        ''' </summary>
        Public Property ColumnWidth(ByVal Col As Integer) As Single
            Get
                Return m_ColWidth(Col - 1)
            End Get
            Set(ByVal Value As Single)
                m_ColWidth(Col - 1) = Value
            End Set
        End Property

        ''' <summary>
        ''' Adds a row at the end; the text, split on tabs, fills its cells from column 1.
        ''' </summary>
        Public Sub AddItem(ByVal Text As String)
            ' Split on an empty string gives one empty element, so AddItem("") still adds a row
            ' with one cell. "A" & vbTab & "B" fills column 1 with A and column 2 with B.
            Dim arrText() As String = Split(Text, vbTab)
            Dim iCol As Integer
            ' The row starts with no cells; Cell grows it to each column as that column is
            ' written.
            m_Rows.Add(New clsCell() {})
            For iCol = 0 To arrText.Length - 1
                Cell(m_Rows.Count, iCol + 1).Text = arrText(iCol)
            Next
        End Sub

        Public ReadOnly Property Rows() As Integer
            Get
                Return m_Rows.Count
            End Get
        End Property

        ''' <summary>
        ''' Every accessor goes through here, so even reading a cell past the row's end creates the
        ''' missing cells. A Row outside 1 to Rows makes the List throw, and a Col below 1 throws
        ''' here. Example: a row of 2 cells read at Col 5 becomes 5 cells, the three new ones blank.
        ''' </summary>
        Private Function Cell(ByVal Row As Integer, ByVal Col As Integer) As clsCell
            Dim arrCells() As clsCell = m_Rows(Row - 1)
            Dim iCol As Integer
            If Col < 1 Then Throw New ArgumentOutOfRangeException("Col")
            If arrCells.Length < Col Then
                ReDim Preserve arrCells(Col - 1)
                For iCol = 0 To Col - 1
                    If arrCells(iCol) Is Nothing Then arrCells(iCol) = New clsCell
                Next
                ' ReDim Preserve makes a new array, so it must be stored back or the grown row
                ' would be lost.
                m_Rows(Row - 1) = arrCells
            End If
            Return arrCells(Col - 1)
        End Function

        Public Property TextMatrix(ByVal Row As Integer, ByVal Col As Integer) As String
            Get
                Return Cell(Row, Col).Text
            End Get
            Set(ByVal Value As String)
                Cell(Row, Col).Text = Value
            End Set
        End Property

        Public Property ForeColorMatrix(ByVal Row As Integer, ByVal Col As Integer) As Color
            Get
                Return Cell(Row, Col).ForeColor
            End Get
            Set(ByVal Value As Color)
                Cell(Row, Col).ForeColor = Value
            End Set
        End Property

        ''' <summary>
        ''' Color.Empty draws the cell in the grid's BackColor.
        ''' </summary>
        Public Property BackColorMatrix(ByVal Row As Integer, ByVal Col As Integer) As Color
            Get
                Return Cell(Row, Col).BackColor
            End Get
            Set(ByVal Value As Color)
                Cell(Row, Col).BackColor = Value
            End Set
        End Property

        Public Property FontBoldMatrix(ByVal Row As Integer, ByVal Col As Integer) As Boolean
            Get
                Return Cell(Row, Col).Bold
            End Get
            Set(ByVal Value As Boolean)
                Cell(Row, Col).Bold = Value
            End Set
        End Property

        Public Property TextUnderlineMatrix(ByVal Row As Integer, ByVal Col As Integer) As Boolean
            Get
                Return Cell(Row, Col).Underline
            End Get
            Set(ByVal Value As Boolean)
                Cell(Row, Col).Underline = Value
            End Set
        End Property

        Public Property TextAlignMatrix(ByVal Row As Integer, ByVal Col As Integer) As TextAlign
            Get
                Return Cell(Row, Col).Align
            End Get
            Set(ByVal Value As TextAlign)
                Cell(Row, Col).Align = Value
            End Set
        End Property

        ''' <summary>
        ''' Numeric text is drawn formatted with this string; the text kept is unchanged.
        ''' </summary>
        Public Property FormatStringMatrix(ByVal Row As Integer, ByVal Col As Integer) As String
            Get
                Return Cell(Row, Col).FormatString
            End Get
            Set(ByVal Value As String)
                Cell(Row, Col).FormatString = Value
            End Set
        End Property

        Public Property FontName() As String
            Get
                Return m_FontName
            End Get
            Set(ByVal Value As String)
                m_FontName = Value
                SetFont()
            End Set
        End Property

        Public Property FontSize() As Single
            Get
                Return m_FontSize
            End Get
            Set(ByVal Value As Single)
                m_FontSize = Value
                SetFont()
            End Set
        End Property

        Private Sub SetFont()
            ' A new font is made only once both a name and a positive size are known, so setting
            ' either one first keeps the old font. The old font is disposed before it is replaced.
            If m_FontName <> "" AndAlso m_FontSize > 0 Then m_Font.Dispose() : m_Font = New Font(m_FontName, m_FontSize)
        End Sub

        ''' <summary>
        ''' The row height follows the font.
        ''' </summary>
        Private ReadOnly Property RowHeight() As Integer
            Get
                ' Four pixels of padding are added to the font's height, rounded up: a height of
                ' 14.3 gives 15 + 4 = 19.
                Return CInt(Math.Ceiling(m_Font.GetHeight())) + 4
            End Get
        End Property

        Private ReadOnly Property RowsTop() As Integer
            Get
                ' When visible, the header takes the height of one row above row 1.
                Return If(ColumnHeaderVisible, RowHeight, 0)
            End Get
        End Property

        ''' <summary>
        ''' Sums the widths of the columns before Col. With widths 50 and 80, column 1 starts at 0,
        ''' column 2 at 50 and column 3 at 130. Count + 1 gives the total width, which HitTest uses
        ''' as the last right edge.
        ''' </summary>
        Private Function ColumnLeft(ByVal Col As Integer) As Single
            Dim iCol As Integer
            Dim sngLeft As Single = 0
            For iCol = 1 To Col - 1
                sngLeft += m_ColWidth(iCol - 1)
            Next
            Return sngLeft
        End Function

        Public Sub DrawColumns(ByVal g As Graphics)
            Dim iCol As Integer
            If Not ColumnHeaderVisible Then Exit Sub
            ' Headers use a bold copy of the grid font and the system control colours, always left
            ' aligned, in the top band.
            Using oFont As New Font(m_Font, FontStyle.Bold)
                For iCol = 1 To m_ColName.Count
                    DrawText(g, New RectangleF(ColumnLeft(iCol), 0, m_ColWidth(iCol - 1), RowHeight), m_ColName(iCol - 1), oFont, SystemColors.ControlText, SystemColors.Control, TextAlign.Left)
                Next
            End Using
        End Sub

        Public Sub DrawRows(ByVal g As Graphics)
            Dim iRow, iCol As Integer
            For iRow = 1 To Rows
                ' Every row is drawn across every added column, so drawing also creates any cells
                ' a row lacks.
                For iCol = 1 To m_ColWidth.Count
                    DrawCell(iRow, iCol, g)
                Next
            Next
        End Sub

        Public Sub DrawCell(ByVal Row As Integer, ByVal Col As Integer, ByVal g As Graphics)
            Dim oCell As clsCell = Cell(Row, Col)
            Dim strText As String = oCell.Text
            Dim Style As FontStyle = FontStyle.Regular
            ' Only text that parses as a number is formatted. With "#,##0.00", "44200" draws as
            ' "44,200.00" under a culture using those separators; other text is drawn as kept.
            If oCell.FormatString <> "" AndAlso IsNumeric(strText) Then strText = CDbl(strText).ToString(oCell.FormatString)
            If oCell.Bold Then Style = Style Or FontStyle.Bold
            If oCell.Underline Then Style = Style Or FontStyle.Underline
            Using oFont As New Font(m_Font, Style)
                ' The row top is RowsTop + (Row - 1) * RowHeight: with a header and a row height
                ' of 19, row 3 starts at 19 + 38 = 57.
                DrawText(g, New RectangleF(ColumnLeft(Col), RowsTop + (Row - 1) * RowHeight, m_ColWidth(Col - 1), RowHeight), strText, oFont,
                         If(oCell.ForeColor.IsEmpty, Color.Black, oCell.ForeColor), If(oCell.BackColor.IsEmpty, BackColor, oCell.BackColor), oCell.Align)
            End Using
        End Sub

        Private Sub DrawText(ByVal g As Graphics, ByVal Rect As RectangleF, ByVal Text As String, ByVal oFont As Font, ByVal ForeColor As Color, ByVal BackColor As Color, ByVal Align As TextAlign)
            ' The background fills the whole rectangle; the text is inset 2 pixels on each side,
            ' centred vertically and not wrapped.
            Using brBack As New SolidBrush(BackColor), brText As New SolidBrush(ForeColor), oFormat As New StringFormat(StringFormatFlags.NoWrap)
                g.FillRectangle(brBack, Rect)
                oFormat.LineAlignment = StringAlignment.Center
                oFormat.Alignment = If(Align = TextAlign.Right, StringAlignment.Far, StringAlignment.Near)
                g.DrawString(Text, oFont, brText, New RectangleF(Rect.X + 2, Rect.Y, Rect.Width - 4, Rect.Height), oFormat)
                If Border Then
                    Using oPen As New Pen(BorderColor)
                        ' The border is drawn one pixel in from the right and bottom so it stays
                        ' inside the cell's rectangle.
                        g.DrawRectangle(oPen, Rect.X, Rect.Y, Rect.Width - 1, Rect.Height - 1)
                    End Using
                End If
            End Using
        End Sub

        ''' <summary>
        ''' Finds the cell at a point; False when the point is on no cell.
        ''' </summary>
        Private Function HitTest(ByVal x As Single, ByVal y As Single, ByRef Row As Integer, ByRef Col As Integer) As Boolean
            If y < RowsTop OrElse x < 0 Then Return False
            ' Example with a header and a row height of 19: y = 60 gives floor(41 / 19) + 1, which
            ' is row 3.
            Row = CInt(Math.Floor((y - RowsTop) / RowHeight)) + 1
            If Row > Rows Then Return False
            ' Col is both the ByRef result and the loop variable: it ends at the first column
            ' whose right edge lies beyond x. A point to the right of the last column falls
            ' through to False.
            For Col = 1 To m_ColWidth.Count
                If x < ColumnLeft(Col + 1) Then Return True
            Next
            Return False
        End Function

        Public Function OnMouseDown(ByVal x As Single, ByVal y As Single) As Boolean
            Dim Row, Col As Integer
            If Not HitTest(x, y, Row, Col) Then Return False
            RowSel = Row
            ColSel = Col
            Return True
        End Function

        ''' <summary>
        ''' Raises MouseLeave for the cell left and MouseOver for the cell entered, only when the
        ''' cell under the pointer changes.
        ''' </summary>
        Public Sub OnMouseOver(ByVal x As Single, ByVal y As Single)
            Dim Row, Col As Integer
            If Not HitTest(x, y, Row, Col) Then
                ' HitTest may have written a row before failing, so both values are reset to the 0
                ' that means no cell.
                Row = 0
                Col = 0
            End If
            ' Moving inside the same cell, or staying off every cell, raises nothing.
            If Row = m_RowOver AndAlso Col = m_ColOver Then Exit Sub
            ' MouseLeave comes before the stored cell changes and before MouseOver for the new
            ' one.
            If m_RowOver > 0 Then RaiseEvent MouseLeave(m_RowOver, m_ColOver)
            m_RowOver = Row
            m_ColOver = Col
            If Row > 0 Then RaiseEvent MouseOver(Row, Col, x, y)
        End Sub

    End Class

End Namespace
