Namespace Global.OnlineAsset.Libraries.BroadcastMsg

    ''' <summary>
    ''' One broadcast message, "TYPE,field;field;...". The fields after the comma are numbered
    ''' from 1, as QuoteField numbers them.
    ''' </summary>
    Public Class Message

        ''' <summary>
        ''' The SET index update (IU): QuoteField's layout, with the market totals after it.
        ''' </summary>
        Public Enum SET_IU
            Open = prjForeign.QuoteField.Open
            Close = prjForeign.QuoteField.Close
            Chg = prjForeign.QuoteField.Change
            PChg = prjForeign.QuoteField.PercentChange
            Time = prjForeign.QuoteField.Time
            Total_Value = 18
            Total_Volume = 19
        End Enum

        Private m_MsgType As String = ""
        Private m_Fields() As String = {}

        Public ReadOnly Property MsgType() As String
            Get
                Return m_MsgType
            End Get
        End Property

        Public Sub DataInMsg(ByVal Text As String)
            Dim arrText() As String = Split(Text, ",", 2)
            m_MsgType = arrText(0)
            If arrText.Length > 1 Then
                m_Fields = Split(arrText(1), ";")
            Else
                m_Fields = New String() {}
            End If
        End Sub

        ''' <summary>
        ''' Field n of the message, or "" when the message has fewer fields.
        ''' </summary>
        Public Function GetValue(ByVal Field As Integer) As String
            If Field < 1 OrElse Field > m_Fields.Length Then Return ""
            Return m_Fields(Field - 1)
        End Function

    End Class

End Namespace
