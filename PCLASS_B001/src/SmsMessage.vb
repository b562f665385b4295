Namespace pub

    '待发短信
    Public Class SmsMessage
        ''' <summary>
        ''' Both fields start as empty strings, not Nothing.
        ''' </summary>
        Public Property Content As String = ""
        Public Property Mobile As String = ""

        Public Sub New()
        End Sub
    End Class

End Namespace
