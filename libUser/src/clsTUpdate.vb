''' <summary>
''' Updates the program's own files from the FTP folder that clsTFtp.Init named: each file there
''' that is missing in the current folder, or differs in size, is downloaded into it. Errors are
''' left to the caller.
''' </summary>
Public Class clsTUpdate

    Public Sub UpdateFileMe()
        Dim strUrl As String = "ftp://" & clsTFtp.Host & ":" & clsTFtp.Port & "/" & clsTFtp.RemoteDir.Trim("/"c) & "/"
        Dim strList As String
        Using resp As FtpWebResponse = GetResponse(strUrl, WebRequestMethods.Ftp.ListDirectoryDetails)
            Using sr As New StreamReader(resp.GetResponseStream())
                strList = sr.ReadToEnd()
            End Using
        End Using
        'Unix格式: 权限 链接数 所有者 组 大小 月 日 时间 文件名
        For Each strLine As String In strList.Split(New Char() {ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
            Dim lstField() As String = New Regex("\s+").Split(strLine.Trim, 9)
            If lstField.Length < 9 OrElse Not strLine.StartsWith("-") Then Continue For
            Dim strFile As String = lstField(8)
            If File.Exists(strFile) AndAlso New FileInfo(strFile).Length = CLng(lstField(4)) Then Continue For
            Using resp As FtpWebResponse = GetResponse(strUrl & Uri.EscapeDataString(strFile), WebRequestMethods.Ftp.DownloadFile)
                Using fs As FileStream = File.Create(strFile)
                    resp.GetResponseStream().CopyTo(fs)
                End Using
            End Using
        Next
    End Sub

    Private Shared Function GetResponse(ByVal strUrl As String, ByVal strMethod As String) As FtpWebResponse
        Dim req As FtpWebRequest = CType(WebRequest.Create(strUrl), FtpWebRequest)
        req.Method = strMethod
        req.Credentials = New NetworkCredential(clsTFtp.User, clsTFtp.Password)
        req.UseBinary = True
        Return CType(req.GetResponse(), FtpWebResponse)
    End Function
End Class
