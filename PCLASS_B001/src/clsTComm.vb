Namespace pub

    '公用函数
    Public Class clsTComm
        ''' <summary>
        ''' Shared by all instances: mLock guards mLastStamp, so concurrent callers in the process
        ''' get distinct stamps.
        ''' </summary>
        Private Shared ReadOnly mLock As New Object
        Private Shared mLastStamp As Long

        '时间戳 yyyyMMddHHmmss + 万分之一秒 (18位), 严格递增
        Private Shared Function NextStamp() As String
            SyncLock mLock
                Dim dtNow As Date = Now
                ' The seconds-resolution number is multiplied by 10000, then Ticks\1000 mod 10000
                ' is added; Ticks count 100 ns, so this adds ten-thousandths of a second, and a
                ' time of hh:mm:ss.1234 ends the stamp in 1234.
                Dim lStamp As Long = CLng(dtNow.ToString("yyyyMMddHHmmss")) * 10000 + (dtNow.Ticks \ 1000) Mod 10000
                ' Two calls within the same 100 µs, or a clock set back, get the previous stamp
                ' plus 1 instead, so order holds even if the digits then no longer read as a real
                ' time.
                If lStamp <= mLastStamp Then lStamp = mLastStamp + 1
                mLastStamp = lStamp
                Return lStamp.ToString
            End SyncLock
        End Function

        '操作ID: 前缀 + 时间戳, 按时间排序, 不重复
        Public Function GetCZID(ByVal strPrefix As String) As String
            Return strPrefix & NextStamp()
        End Function

        Public Function GetCZID(ByVal strPrefix As String, ByVal iSeq As Integer) As String
            ' iSeq is padded to at least three digits, so 7 gives "007"; 1000 gives four digits
            ' and makes the ID longer.
            Return strPrefix & NextStamp() & iSeq.ToString("000")
        End Function

        '文件编码: BOM, 无BOM的UTF-8, 否则GB2312(936)
        Public Function DetectFileEncoding(ByVal strPath As String) As Text.Encoding
            ' The whole file is read; BOMs are checked first, in the order UTF-8, UTF-16 LE,
            ' UTF-16 BE.
            Dim bytData() As Byte = File.ReadAllBytes(strPath)
            If bytData.Length >= 3 AndAlso bytData(0) = &HEF AndAlso bytData(1) = &HBB AndAlso bytData(2) = &HBF Then Return Text.Encoding.UTF8
            If bytData.Length >= 2 AndAlso bytData(0) = &HFF AndAlso bytData(1) = &HFE Then Return Text.Encoding.Unicode
            If bytData.Length >= 2 AndAlso bytData(0) = &HFE AndAlso bytData(1) = &HFF Then Return Text.Encoding.BigEndianUnicode
            Try
                ' The strict decoder throws on any invalid UTF-8 sequence; pure ASCII and an empty
                ' file pass and count as UTF-8.
                Call New Text.UTF8Encoding(False, True).GetString(bytData)
                Return Text.Encoding.UTF8
            Catch ex As Text.DecoderFallbackException
                Return Text.Encoding.GetEncoding(936)
            End Try
        End Function
    End Class

End Namespace
