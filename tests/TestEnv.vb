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
        db.ConnToSQLServer(MariaDbConnString(""))
        db.ExecuteSql("drop database if exists `" & strDatabase & "`")
        db.ExecuteSql("create database `" & strDatabase & "` character set utf8mb4 collate utf8mb4_general_ci")
    End Sub

    '运行程序, 返回标准输出和错误输出 (最多等60秒)
    Public Function RunProcess(ByVal strExe As String, ByVal strArgs As String, ByVal strWorkDir As String) As String
        Dim info As New ProcessStartInfo(strExe, strArgs)
        info.WorkingDirectory = strWorkDir
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        info.RedirectStandardError = True
        Using p As Process = Process.Start(info)
            Dim errTask = p.StandardError.ReadToEndAsync()
            Dim strOut As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit(60000)
            Return strOut & errTask.Result
        End Using
    End Function

    '本测试程序所在的文件夹 (PCLASS_B001.dll, SSSM.exe, WRICH.exe, layout.sh 都在这里)
    Public ReadOnly Property BinDir() As String
        Get
            Return Path.GetDirectoryName(GetType(clsTConfig).Assembly.Location)
        End Get
    End Property
End Module
