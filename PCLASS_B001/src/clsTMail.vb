Imports System.Net
Imports System.Net.Mail
Imports System.Text.RegularExpressions

Namespace pub

    ''' <summary>
    ''' 发送邮件: InitMail保存SMTP设置, SendMail通过服务器的25端口发送. 失败时返回含"发送失败"的文字.
    ''' </summary>
    Public Class clsTMail
        ''' <summary>
        ''' Guards the four settings, so SendMail reads a set from one InitMail call and never a mix
        ''' of two.
        ''' </summary>
        Private ReadOnly mLock As New Object
        Private mServer As String = ""
        Private mUser As String = ""
        Private mPassword As String = ""
        Private mSsl As Boolean

        ''' <summary>
        ''' Always returns 1.
        ''' </summary>
        Public Function InitMail(ByVal strServer As String, ByVal strUser As String, ByVal strPassword As String, ByVal strSsl As String) As Integer
            SyncLock mLock
                mServer = strServer
                mUser = strUser
                mPassword = strPassword
                ' "1", or "true" in any case, turns SSL on; anything else, Nothing included, turns
                ' it off.
                mSsl = strSsl = "1" OrElse String.Equals(strSsl, "true", StringComparison.OrdinalIgnoreCase)
            End SyncLock
            Return 1
        End Function

        Public Function SendMail(ByVal strTo As String, ByVal strSubject As String, ByVal strBody As String, ByVal ParamArray strFiles() As String) As String
            Try
                Dim smtp As SmtpClient
                Dim strFrom As String
                SyncLock mLock
                    If String.IsNullOrEmpty(mServer) Then Return "发送失败: 邮件服务器未设置"
                    ' The client is built under the lock, but the send runs after the lock is
                    ' released, so a slow server doesn't block InitMail.
                    smtp = New SmtpClient(mServer, 25)
                    smtp.EnableSsl = mSsl
                    ' Without a user name the mail is sent without credentials.
                    If mUser.Length > 0 Then smtp.Credentials = New NetworkCredential(mUser, mPassword)
                    ' The sender is the user name when it looks like an address; otherwise it is
                    ' the user name, "@" and the server name joined.
                    strFrom = If(IsValidEmail(mUser), mUser, mUser & "@" & mServer)
                End SyncLock
                '附件的文件在返回时关闭, 发送失败也一样 (Mono的MailMessage.Dispose不关闭它们)
                Using msg As New MailMessage(strFrom, strTo, strSubject, strBody), lstAttach As AttachmentCollection = msg.Attachments
                    For Each strFile As String In strFiles
                        ' Empty or missing attachment paths are skipped without notice.
                        If Not String.IsNullOrEmpty(strFile) AndAlso File.Exists(strFile) Then msg.Attachments.Add(New Attachment(strFile))
                    Next
                    smtp.Send(msg)
                End Using
                Return "发送成功"
            Catch ex As Exception
                clsTTrace.TraceError(ex)
                Return "发送失败: " & ex.Message
            End Try
        End Function

        Public Function IsValidEmail(ByVal strEmail As String) As Boolean
            ' Requires exactly one @, no whitespace, and a dot somewhere after the @; Nothing
            ' gives False.
            Return strEmail IsNot Nothing AndAlso Regex.IsMatch(strEmail, "^[^@\s]+@[^@\s]+\.[^@\s]+$")
        End Function
    End Class

End Namespace
