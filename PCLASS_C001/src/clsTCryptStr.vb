Imports System.Security.Cryptography

Namespace pub

    ''' <summary>
    ''' 字符串加密: 逐字符加密, 每个字符变为4个字符 (一个G-V的字母 + 3位十六进制), 所以
    ''' Enc(a &amp; b) = Enc(a) &amp; Enc(b), LIKE '%' + Enc(词) + '%' 只在字符边界上匹配.
    ''' 结果只含大写字母和数字, 可直接放入SQL字符串.
    ''' </summary>
    Public Class clsTCryptStr
        Private Const KEY_XOR As Integer = &H5A3C
        Private Const LEAD As String = "GHIJKLMNOPQRSTUV"
        Private Shared ReadOnly DES_KEY() As Byte = Encoding.ASCII.GetBytes("WRICHDES")

        Public Function EncryptString(ByVal strText As String) As String
            Dim sb As New StringBuilder(strText.Length * 4)
            For Each c As Char In strText
                ' Example: "A" is &H41; XOR &H5A3C gives &H5A7D, whose top nibble 5 picks LEAD(5)
                ' "L" and whose low 12 bits give "A7D", so "A" encrypts to "LA7D".
                Dim iCode As Integer = AscW(c) Xor KEY_XOR
                sb.Append(LEAD(iCode >> 12)).Append((iCode And &HFFF).ToString("X3"))
            Next
            Return sb.ToString
        End Function

        Public Function DecryptString(ByVal strText As String) As String
            Dim sb As New StringBuilder(strText.Length \ 4)
            ' Reads whole four-character groups; a shorter group at the end is ignored.
            For i As Integer = 0 To strText.Length - 4 Step 4
                Dim iCode As Integer = (LEAD.IndexOf(strText(i)) << 12) Or Convert.ToInt32(strText.Substring(i + 1, 3), 16)
                sb.Append(ChrW(iCode Xor KEY_XOR))
            Next
            Return sb.ToString
        End Function

        'DES加密, Base64输出
        Public Function DesBase64Encrypt(ByVal strText As String) As String
            Using des As New DESCryptoServiceProvider()
                Dim bytIn() As Byte = Encoding.UTF8.GetBytes(strText)
                ' The same key bytes serve as both key and IV, so equal input always gives equal
                ' output.
                Dim bytOut() As Byte = des.CreateEncryptor(DES_KEY, DES_KEY).TransformFinalBlock(bytIn, 0, bytIn.Length)
                Return Convert.ToBase64String(bytOut)
            End Using
        End Function
    End Class

End Namespace
