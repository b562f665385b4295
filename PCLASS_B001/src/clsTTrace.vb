Namespace pub

    ''' <summary>
    ''' 跟踪日志: 每天一个 TraceLog_yyyyMMdd.txt 和 ErrorLog_yyyyMMdd.txt, 在PCLASS_B001.dll旁的log文件夹.
    ''' 错误同时写入TraceLog (带Error字样). 每次写完即关闭文件, 线程安全, 从不抛出异常.
    ''' </summary>
    Public Module clsTTrace
        ''' <summary>
        ''' One lock for all writers, so lines from different threads never interleave within a
        ''' file.
        ''' </summary>
        Private ReadOnly mLock As New Object

        '当前TraceLog文件的完整路径 (文件夹已存在)
        Public ReadOnly Property mTraceFile() As String
            Get
                ' Recomputed on each read, so after midnight it names the next day's file.
                Return LogFile("TraceLog")
            End Get
        End Property

        Private Function LogFile(ByVal strKind As String) As String
            ' The log folder sits beside the assembly that holds clsTConfig, which is this dll.
            Dim strDir As String = Path.Combine(Path.GetDirectoryName(GetType(clsTConfig).Assembly.Location), "log")
            Try
                ' A failure here is ignored; the write that follows then fails and is swallowed as
                ' well.
                Directory.CreateDirectory(strDir)
            Catch ex As Exception
            End Try
            Return Path.Combine(strDir, strKind & "_" & Now.ToString("yyyyMMdd") & ".txt")
        End Function

        Private Sub WriteLine(ByVal strKind As String, ByVal strText As String)
            Try
                SyncLock mLock
                    ' Each line is a millisecond timestamp, a tab and the text; the file is opened
                    ' and closed for every line.
                    File.AppendAllText(LogFile(strKind), Now.ToString("yyyy-MM-dd HH:mm:ss.fff") & vbTab & strText & vbCrLf)
                End SyncLock
            Catch ex As Exception
            End Try
        End Sub

        Public Sub TraceError(ByVal ex As Exception)
            ' A Nothing exception still logs a line, with empty text after Error.
            Dim strText As String = "Error" & vbTab & If(ex Is Nothing, "", ex.ToString)
            WriteLine("ErrorLog", strText)
            WriteLine("TraceLog", strText)
        End Sub

        Public Sub TraceInformation(ByVal strMsg As String)
            WriteLine("TraceLog", "Information" & vbTab & strMsg)
        End Sub

        Public Sub TraceInformation(ByVal strAction As String, ByVal strUser As String, ByVal strMsg As String)
            WriteLine("TraceLog", "Information" & vbTab & strAction & vbTab & strUser & vbTab & strMsg)
        End Sub
    End Module

End Namespace
