''' <summary>
''' The records of one list, in the order the web service sent them.
''' </summary>
Public Class clsListOfSymbols
    Public Symbols As New List(Of clsSymbol)
End Class
