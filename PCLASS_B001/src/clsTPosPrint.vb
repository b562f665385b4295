Namespace pub

    '小票打印: 把文字写入端口或打印机路径 (如LPT1)
    Public Class clsTPosPrint
        Public Sub PrintString(ByVal strText As String, ByVal strPort As String)
            ' Encodes in code page 936 and replaces whatever the port or file path currently
            ' holds.
            File.WriteAllText(strPort, strText, Text.Encoding.GetEncoding(936))
        End Sub
    End Class

End Namespace
