Namespace pub

    '汉字处理
    Public Class clsTChn
        'GB2312一级汉字(按拼音排序)各声母的起始区位码
        Private Shared ReadOnly PY_START() As Integer = {&HB0A1, &HB0C5, &HB2C1, &HB4EE, &HB6EA, &HB7A2, &HB8C1, &HB9FE, &HBBF7, &HBFA6, &HC0AC, &HC2E8, &HC4C3, &HC5B6, &HC5BE, &HC6DA, &HC8BB, &HC8F6, &HCBFA, &HCDDA, &HCEF4, &HD1B9, &HD4D1, &HD7FA}
        ''' <summary>
        ''' 23 letters, one for each range in PY_START; PY_START has one more entry, which is the
        ''' upper bound of the last range.
        ''' </summary>
        Private Const PY_LETTER As String = "ABCDEFGHJKLMNOPQRSTWXYZ"

        '取汉字拼音首字母作为简码; 字母和数字保留, 其它字符略去
        Public Shared Function GetPyAbbr(ByVal strText As String) As String
            Dim enc As Text.Encoding = Text.Encoding.GetEncoding(936)
            Dim sb As New Text.StringBuilder
            For Each c As Char In strText
                ' ASCII letters and digits are copied with their case kept.
                If Char.IsLetterOrDigit(c) AndAlso AscW(c) < 128 Then
                    sb.Append(c)
                Else
                    ' Only characters whose code page 936 form is two bytes are looked up; all
                    ' others are dropped.
                    Dim bytCode() As Byte = enc.GetBytes(c.ToString)
                    If bytCode.Length = 2 Then
                        ' The first byte is the high part, so bytes hi and lo give hi*256+lo; a
                        ' code between PY_START(0) and PY_START(1) gives "A", and a code outside
                        ' every range adds nothing.
                        Dim iCode As Integer = bytCode(0) * 256 + bytCode(1)
                        For i As Integer = 0 To PY_LETTER.Length - 1
                            If iCode >= PY_START(i) AndAlso iCode < PY_START(i + 1) Then
                                sb.Append(PY_LETTER(i))
                                Exit For
                            End If
                        Next
                    End If
                End If
            Next
            Return sb.ToString
        End Function
    End Class

End Namespace
