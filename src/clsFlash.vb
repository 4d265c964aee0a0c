''' <summary>
''' Flashes one grid cell once: the cell takes the flash colour at once, and ActiveFlash, the
''' handler of the timer that DataIn starts, puts back the back colour and stops that timer. The
''' end draws on the grid's current Graphics: GetDC disposes the one the flash began with.
''' </summary>
Public Class clsFlash
    Private m_Grid As clsGridList.clsGridList
    Private m_Row, m_Col As Integer
    Private m_BackColor As Color
    ''' <summary>
    ''' The timer raises Elapsed on a pool thread, so the redraw is posted back to the thread that
    ''' made the flash, which draws the grid.
    ''' </summary>
    Private m_Context As Threading.SynchronizationContext

    Public Sub New(ByVal Grid As clsGridList.clsGridList, ByVal Row As Integer, ByVal Col As Integer, ByVal BackColor As Color, ByVal gDC As Graphics, ByVal FlashColor As Color)
        m_Grid = Grid
        m_Row = Row
        m_Col = Col
        m_BackColor = BackColor
        m_Context = Threading.SynchronizationContext.Current
        m_Grid.BackColorMatrix(Row, Col) = FlashColor
        m_Grid.DrawCell(Row, Col, gDC)
    End Sub

    Public Sub ActiveFlash(ByVal sender As Object, ByVal e As Timers.ElapsedEventArgs)
        CType(sender, Timers.Timer).Stop()
        If m_Context Is Nothing Then
            EndFlash(Nothing)
        Else
            m_Context.Post(AddressOf EndFlash, Nothing)
        End If
    End Sub

    Private Sub EndFlash(ByVal State As Object)
        m_Grid.BackColorMatrix(m_Row, m_Col) = m_BackColor
        m_Grid.DrawCell(m_Row, m_Col, m_Grid.gDC)
    End Sub
End Class
