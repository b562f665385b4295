Imports PCLASS_B001.pub

''' <summary>
''' Helpers the tests share. The test script (tests/run.sh) starts MariaDB on 127.0.0.1, port
''' TEST_DB_PORT (default 3307), user root without password, and runs the tests from a lower-case
''' copy of the output folder, so wrich.config beside PCLASS_B001.dll is found by clsTConfig.
''' </summary>
Public Module TestEnv

    Public Function MariaDbConnString(ByVal strDatabase As String, Optional ByVal strHost As String = "127.0.0.1") As String
        Dim strPort As String = Environment.GetEnvironmentVariable("TEST_DB_PORT")
        If String.IsNullOrEmpty(strPort) Then strPort = "3307"
        Return "Server=" & strHost & ";Port=" & strPort & ";User ID=root;Password=;Database=" & strDatabase & ";"
    End Function

    '删除并新建一个空的MariaDB数据库
    Public Sub CreateDatabase(ByVal strDatabase As String)
        Dim db As New clsTSql
        ' An empty database name connects to the server alone, which drop and create database
        ' need.
        db.ConnToSQLServer(MariaDbConnString(""))
        ' Dropping first makes the database fresh even when the name already exists; the
        ' backquotes quote the name.
        db.ExecuteSql("drop database if exists `" & strDatabase & "`")
        ' utf8mb4 lets the Chinese table names, column names and values be stored.
        db.ExecuteSql("create database `" & strDatabase & "` character set utf8mb4 collate utf8mb4_general_ci")
    End Sub

    '新的空数据库: "sqlite" 为临时文件夹中的SQLite文件 (Access的一种), 否则为新的MariaDB数据库
    Public Function NewDb(ByVal strEngine As String) As clsTDb
        ' A Guid in N form has no hyphens, so the name is valid both as a file name and as a
        ' MariaDB name.
        Dim strName As String = "test_" & Guid.NewGuid().ToString("N")
        If strEngine = "sqlite" Then
            Dim strFile As String = Path.Combine(Path.GetTempPath(), strName & ".mdb")
            ' An empty .mdb file is written first and ConnToAccess opens it; sqlite gives a
            ' clsTMdb, any other engine a clsTSql.
            File.WriteAllBytes(strFile, New Byte() {})
            Dim mdb As New clsTMdb
            mdb.ConnToAccess(strFile, "admin", "")
            Return mdb
        End If
        CreateDatabase(strName)
        Dim sql As New clsTSql
        sql.ConnToSQLServer(MariaDbConnString(strName))
        Return sql
    End Function

    '新的空数据库, 表和视图由clsTSpxx的定义建立; 操作员1001
    Public Function NewSpxx(ByVal strEngine As String, ByRef db As clsTDb) As libSpxx.clsTSpxx
        db = NewDb(strEngine)
        Dim sSpxx As New libSpxx.clsTSpxx
        sSpxx.initSpxx(EnumDbType.DbTypeAccess, db)
        ' Only tables, columns and views are built here; unlike the schema tests, InitTableData
        ' and the indexes are left out.
        sSpxx.CheckTableAndColumnsByDefine()
        sSpxx.CreateOrAlterView()
        ' Operator 1001 matches the 操作员 that the tests write in their rows.
        sSpxx.gVvUserId = "1001"
        Return sSpxx
    End Function

    '不重复的13位数字 (条码、类别名称等)
    Public Function NewCode() As String
        ' The ID is made with an empty prefix and its first five characters are dropped.
        Return New clsTComm().GetCZID("").Substring(5)
    End Function

    '运行程序, 返回标准输出和错误输出 (最多等60秒)
    Public Function RunProcess(ByVal strExe As String, ByVal strArgs As String, ByVal strWorkDir As String) As String
        Dim info As New ProcessStartInfo(strExe, strArgs)
        info.WorkingDirectory = strWorkDir
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        info.RedirectStandardError = True
        Using p As Process = Process.Start(info)
            ' stderr is read asynchronously while stdout is read to the end, so a full stderr pipe
            ' cannot stall the child; the result is stdout followed by stderr.
            Dim errTask = p.StandardError.ReadToEndAsync()
            Dim strOut As String = p.StandardOutput.ReadToEnd()
            ' ReadToEnd returns only once stdout closes; the wait after it is bounded to 60
            ' seconds.
            p.WaitForExit(60000)
            Return strOut & errTask.Result
        End Using
    End Function

    '临时文件夹中新的空文件夹
    Public Function NewDir(ByVal strName As String) As String
        Dim strDir As String = Path.Combine(Path.GetTempPath(), strName & "-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(strDir)
        Return strDir
    End Function

    '新的启动布局 (layout.sh: SSSM.exe, wrich.config, diska里的wrich.exe和程序集), 返回根目录 (小写的路径)
    Public Function NewLayout() As String
        Dim strRoot As String = NewDir("sssm")
        ' layout.sh gets the new root and BinDir and runs inside BinDir.
        RunProcess("bash", "layout.sh " & strRoot & " " & BinDir, BinDir)
        Return strRoot
    End Function

    '在布局的根目录运行SSSM.exe, 返回输出
    Public Function RunSssm(ByVal strRoot As String) As String
        Return RunProcess("mono", Path.Combine(strRoot, "SSSM.exe"), strRoot)
    End Function

    '用/usr/bin/python3启动服务器 (FTP, HTTP, SMTP), 等到127.0.0.1的端口可以连接
    Public Function StartServer(ByVal strArgs As String, ByVal iPort As Integer) As Process
        ' stderr is redirected and read asynchronously by BeginErrorReadLine, so the server never
        ' blocks on writing it.
        Dim p As Process = Process.Start(New ProcessStartInfo("/usr/bin/python3", strArgs) With {.UseShellExecute = False, .RedirectStandardError = True})
        p.BeginErrorReadLine()
        ' Up to 50 tries 200 ms apart, about 10 seconds; if the port never opens, the process is
        ' returned anyway.
        For i As Integer = 1 To 50
            Try
                ' A successful connection is closed at once; it only shows that the server is
                ' listening.
                Using tcp As New Net.Sockets.TcpClient("127.0.0.1", iPort)
                End Using
                Exit For
            Catch ex As Net.Sockets.SocketException
                Threading.Thread.Sleep(200)
            End Try
        Next
        Return p
    End Function

    '本测试程序所在的文件夹 (PCLASS_B001.dll, SSSM.exe, WRICH.exe, layout.sh 都在这里)
    Public ReadOnly Property BinDir() As String
        Get
            ' The folder of the assembly that holds clsTConfig.
            Return Path.GetDirectoryName(GetType(clsTConfig).Assembly.Location)
        End Get
    End Property
End Module

''' <summary>
''' The customer display's serial port for one test: a socat pseudo-terminal pair; wrich.config key
''' COM1 names the near end (clsTLED.Init(1) opens it), the test reads what arrives at the far end.
''' </summary>
Public Class PtyPair
    Implements IDisposable
    ''' <summary>
    ''' socat, which holds both ends of the pair while it runs.
    ''' </summary>
    Private ReadOnly mProcess As Process
    ''' <summary>
    ''' The far end, which the test reads.
    ''' </summary>
    Private ReadOnly mFar As FileStream

    Public Sub New()
        ' -d -d makes socat print each device on stderr in a line containing "PTY is " and the
        ' path.
        mProcess = Process.Start(New ProcessStartInfo("socat", "-d -d pty,raw,echo=0 pty,raw,echo=0") With {.UseShellExecute = False, .RedirectStandardError = True})
        Try
            Dim lstPty As New List(Of String)
            While lstPty.Count < 2
                Dim strLine As String = mProcess.StandardError.ReadLine()
                ' A null line means socat closed stderr before naming both devices.
                Assert.NotNull(strLine)
                ' The path is the text after "PTY is " (7 characters); the first device is the
                ' near end, the second the far end.
                If strLine.Contains("PTY is ") Then lstPty.Add(strLine.Substring(strLine.IndexOf("PTY is ") + 7).Trim())
            End While
            ' COM1 in wrich.config is set to the near end, which clsTLED.Init(1) opens.
            Call New clsTConfig().SetConfigValue("COM1", lstPty(0))
            ' FileShare.ReadWrite lets the display side write to the pair while this stream is
            ' open.
            mFar = New FileStream(lstPty(1), FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
        Catch
            ' Dispose cleans up a half-built pair before the exception goes on; mFar may still be
            ' Nothing.
            Dispose()
            Throw
        End Try
    End Sub

    '远端收到的字符, 读到bDone为真 (每次最多等5秒)
    Public Function Received(ByVal bDone As Func(Of String, Boolean)) As String
        Dim strGot As String = ""
        Dim buf(255) As Byte
        ' bDone is checked before every read, so text that already satisfies it returns without
        ' reading; bytes add up across reads as ASCII.
        While Not bDone(strGot)
            Dim readTask = mFar.ReadAsync(buf, 0, buf.Length)
            ' Each read may wait at most 5 seconds; the failure message shows what had arrived.
            Assert.True(readTask.Wait(5000) AndAlso readTask.Result > 0, "display got: " & strGot)
            strGot &= Text.Encoding.ASCII.GetString(buf, 0, readTask.Result)
        End While
        Return strGot
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If mFar IsNot Nothing Then mFar.Dispose()
        ' COM1 is cleared, so later runs do not open a device that socat no longer serves.
        Call New clsTConfig().SetConfigValue("COM1", "")
        ' socat is killed only while it still runs.
        If Not mProcess.HasExited Then mProcess.Kill()
        mProcess.Dispose()
    End Sub
End Class
