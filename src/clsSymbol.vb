''' <summary>
''' One quote record as the control reads it: from a web service reply or a broadcast message.
''' </summary>
Public Class clsSymbol
    Public Symbol As String
    Public Prev As String
    Public Open As String
    Public High As String
    Public Low As String
    Public Close As String
    Public Chg As String
    Public PChg As String
    Public Time As String
    Public Name As String
    Public Ref As String
    Public Holiday As String
End Class
