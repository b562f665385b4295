Imports System.Security.Cryptography

Namespace pub

    '密码加密: 单向, 相同输入得到相同结果 (SHA256, 十六进制)
    Public Class clsTSafe
        Public Function EnCrypt(ByVal strText As String) As String
            Using sha As SHA256 = SHA256.Create()
                ' BitConverter yields upper-case hex pairs joined by dashes; removing the dashes
                ' leaves 64 characters.
                Return BitConverter.ToString(sha.ComputeHash(Text.Encoding.UTF8.GetBytes(strText))).Replace("-", "")
            End Using
        End Function
    End Class

End Namespace
