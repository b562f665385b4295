Imports bizSpxx.pub
Imports PCLASS_B001.pub

'self-update: a CAB (gcab) from python3 -m http.server, expanded by stubs/expand.exe (cabextract)
'in a start layout whose program is tests/UpdateDriver; help and Office archives from the FTP
'folder (python3-pyftpdlib on port 21), unpacked with clsTRar.
<Collection("biz")>
Public Class JobsUpdateTests
    ''' <summary>
    ''' CAB_URL is served by the http.server that RunUpdate starts on the same port, from a folder
    ''' holding only wrich.cab. RunUpdate and OnlyANewerVersionIsFetched both store it under
    ''' WRICHCAB2_T.
    ''' </summary>
    Private Const CAB_URL As String = "http://www.vendor.example:8734/wrich.cab"

    '存储方式的RAR4压缩文件, 每个含一个文件
    Private Shared ReadOnly mRars As String()() = {
        New String() {"SPOS", "SPOS.chm", "help", "UmFyIRoHAM+QcwAADQAAAAAAAADbaXQAgCgABAAAAAQAAAAArFyHCAAAIVoUMAgAIAAAAFNQT1MuY2htaGVscMQ9ewBABwA="},
        New String() {"office", "office.dll", "office", "UmFyIRoHAM+QcwAADQAAAAAAAAAv33QAgCoABgAAAAYAAAAAAmtRdAAAIVoUMAoAIAAAAG9mZmljZS5kbGxvZmZpY2XEPXsAQAcA"},
        New String() {"Microsoft.Vbe.Interop", "Microsoft.Vbe.Interop.dll", "vbe", "UmFyIRoHAM+QcwAADQAAAAAAAAC0DHQAgDkAAwAAAAMAAAAAAlEuxQAAIVoUMBkAIAAAAE1pY3Jvc29mdC5WYmUuSW50ZXJvcC5kbGx2YmXEPXsAQAcA"},
        New String() {"Microsoft.Office.Interop.Excel", "Microsoft.Office.Interop.Excel.dll", "excel", "UmFyIRoHAM+QcwAADQAAAAAAAABy7XQAgEIABQAAAAUAAAAAu0BkLwAAIVoUMCIAIAAAAE1pY3Jvc29mdC5PZmZpY2UuSW50ZXJvcC5FeGNlbC5kbGxleGNlbMQ9ewBABwA="}}

    '新的启动布局: 运行的程序是diska中的UpdateDriver (diska/wrich.exe去掉), diskb有报表程序集, diska有OSD文件;
    '服务器的新版本是strCab. 返回根目录, strOutput为UpdateDriver的输出
    Private Shared Function RunUpdate(ByVal strCab As String, ByRef strOutput As String) As String
        Dim strRoot As String = NewLayout()
        File.Delete(Path.Combine(strRoot, "diska", "wrich.exe"))
        ' This is the UpdateDriver built next to the tests. Together with the deleted wrich.exe,
        ' it makes the driver the only program in diska.
        File.Copy(Path.Combine(BinDir, "UpdateDriver.exe"), Path.Combine(strRoot, "diska", "UpdateDriver.exe"))
        ' An empty old.OSD in diska lets the first update test check that every OSD file is gone
        ' after the update, including this one.
        File.WriteAllText(Path.Combine(strRoot, "diska", "old.OSD"), "")
        Directory.CreateDirectory(Path.Combine(strRoot, "diskb"))
        ' The first update test expects this file to turn up in diska afterwards, still holding
        ' the text "report".
        File.WriteAllText(Path.Combine(strRoot, "diskb", "Microsoft.ReportViewer.WinForms.dll"), "report")
        Dim strConfig As String = Path.Combine(strRoot, "wrich.config")
        ' The connection string goes in by replacing the closing appSettings tag, so the driver
        ' process reads the VV server from its own config. If the layout's config has no such tag,
        ' nothing is added.
        File.WriteAllText(strConfig, File.ReadAllText(strConfig).Replace("</appSettings>", "<add key=""VVConnectionString"" value=""" & MariaDbConnString("vvserver", "shopnet.example") & """ /></appSettings>"))
        Dim strWeb As String = NewDir("web")
        ' The copy must be named wrich.cab, because that is the file name at the end of CAB_URL.
        File.Copy(strCab, Path.Combine(strWeb, "wrich.cab"))
        'bizDownUpdateByCAB读的测试版设置键没有名称 (".Checked"), 没有设置时为测试版: 用_T定义
        Define("WRICHCABVER2_T", "999000000000", "WRICHCAB2_T", CAB_URL)
        ' The server binds to loopback and serves strWeb. The second argument repeats the port
        ' that CAB_URL uses.
        Dim web As Process = StartServer("-m http.server --bind 127.0.0.1 -d " & strWeb & " 8734", 8734)
        Try
            ' The driver's console output is handed back through strOutput. The tests look in it
            ' for the "bizDownUpdateByCAB: n" return code.
            strOutput = RunProcess("mono", Path.Combine(strRoot, "diska", "UpdateDriver.exe"), strRoot)
        Finally
            ' These steps sit in Finally so that the server stops, and the two update defines
            ' leave GLOBALDEFINE, even when the driver run throws. Otherwise later tests in the
            ' biz collection would still see a pending update. WaitForExit lets the server fully
            ' exit before the next run starts another on the same port.
            web.Kill() : web.WaitForExit()
            VVServer().ExecuteSql("delete from GLOBALDEFINE where NAME in ('WRICHCABVER2_T', 'WRICHCAB2_T')")
        End Try
        ' strOutput is set only when RunProcess returns. If it throws, the exception passes to the
        ' caller after the cleanup.
        Return strRoot
    End Function

    <Fact>
    Public Sub UpdatesIntoTheOtherDiskWhichTheLauncherStarts()
        Dim strNew As String = NewDir("new")
        File.Copy(Path.Combine(BinDir, "WRICH.exe"), Path.Combine(strNew, "wrich.exe"))
        File.WriteAllText(Path.Combine(strNew, "wrich.OSD"), "osd")
        ' -c creates the cabinet and -n stores bare file names, so wrich.exe and wrich.OSD sit at
        ' the cabinet's top level. The cabinet is written beside the folder as strNew & ".cab".
        RunProcess("gcab", "-c -n " & strNew & ".cab wrich.exe wrich.OSD", strNew)
        Dim strOutput As String = ""
        Dim strRoot As String = RunUpdate(strNew & ".cab", strOutput)
        Assert.Contains("bizDownUpdateByCAB: 1", strOutput)
        ' The downloaded cabinet is expected to stay in the root's update folder after expansion.
        Assert.True(File.Exists(Path.Combine(strRoot, "update", "wrich.cab")))
        Assert.Equal("report", File.ReadAllText(Path.Combine(strRoot, "diska", "Microsoft.ReportViewer.WinForms.dll")))
        ' This covers both the old.OSD put into diska and the wrich.OSD carried inside the
        ' cabinet.
        Assert.Empty(Directory.GetFiles(strRoot, "*.OSD", SearchOption.AllDirectories))
        ' After the update, the launcher must still find and start the program on the disk the
        ' config now names.
        Assert.Contains("WRICH started: SSSM", RunSssm(strRoot))
    End Sub

    '解压失败时expand.exe输出"无法打开", DISK不变
    <Fact>
    Public Sub BrokenCabKeepsTheDisk()
        Dim strCab As String = Path.Combine(NewDir("bad"), "wrich.cab")
        ' A plain text file named wrich.cab makes the expand step fail.
        File.WriteAllText(strCab, "not a cabinet")
        Dim strOutput As String = ""
        Dim strRoot As String = RunUpdate(strCab, strOutput)
        ' -1 is the return code for a failed expansion.
        Assert.Contains("bizDownUpdateByCAB: -1", strOutput)
        ' The config still names DiskA, so a failed expansion leaves the disk setting as it was.
        Assert.Contains("value=""DiskA""", File.ReadAllText(Path.Combine(strRoot, "wrich.config")))
    End Sub

    <Fact>
    Public Sub OnlyANewerVersionIsFetched()
        Dim sBiz As clsTBizSpxx = BizAccess
        Assert.True(sBiz.bizDownGetAppVersion("1.10.0.0") > sBiz.bizDownGetAppVersion("1.9.0.0"))
        ' IsDbReady comes from a live connection check, so bizDownUpdateByCAB reads the server's
        ' defines instead of skipping the server.
        sBiz.IsDbReady = sBiz.sUserMod.sVVUser.isDbConnected()
        Define("WRICHCABVER2_T", sBiz.bizDownGetAppVersion("1.0.0.0"), "WRICHCAB2_T", CAB_URL)
        Try
            Assert.Equal(0, sBiz.bizDownUpdateByCAB().iReturn)
        Finally
            VVServer().ExecuteSql("delete from GLOBALDEFINE where NAME in ('WRICHCABVER2_T', 'WRICHCAB2_T')")
        End Try
    End Sub

    <Fact>
    Public Sub FetchesAndUnpacksHelpAndOfficeArchives()
        Dim strServed As String = NewDir("ftp")
        ' pyftpdlib serves strServed as its root, so the archives appear under ftpuser/web/down on
        ' the FTP server.
        Dim strDown As String = Path.Combine(strServed, "ftpuser", "web", "down")
        Directory.CreateDirectory(strDown)
        For Each arr As String() In mRars
            ' Each mRars entry holds the archive's base name, the stored file's name, that file's
            ' text and the archive as base64. Only the first and last are used here.
            File.WriteAllBytes(Path.Combine(strDown, arr(0) & ".rar"), Convert.FromBase64String(arr(3)))
        Next
        Dim strHere As String = NewDir("here")
        Dim sBiz As clsTBizSpxx = BizAccess
        ' Only the account given here, with the password written into wrich.config below, can log
        ' in to this server.
        Dim ftp As Process = StartServer("-m pyftpdlib -i 127.0.0.1 -p 21 -u ftpuser -P ""<FTP_PASSWORD>"" -d " & strServed, 21)
        ' The working directory is saved because the downloads are expected to land in it. It is
        ' switched to strHere before CheckUpdateFile and restored in Finally.
        Dim strOldDir As String = Environment.CurrentDirectory
        Try
            'FTP帐号在wrich.config中, 不在程序集中
            Dim latin1 As Text.Encoding = Text.Encoding.GetEncoding(28591)
            ' The password is encoded as UTF-16 bytes. Both it and the dll are mapped through
            ' Latin-1, one char per byte, so a byte search becomes a string search. The assertion
            ' fails if the password is embedded in bizSpxx.pub.dll as a UTF-16 literal.
            Assert.DoesNotContain(latin1.GetString(Text.Encoding.Unicode.GetBytes("<FTP_PASSWORD>")), latin1.GetString(File.ReadAllBytes(Path.Combine(BinDir, "bizSpxx.pub.dll"))))
            Call New clsTConfig().SetConfigValue("FtpUser", "ftpuser")
            Call New clsTConfig().SetConfigValue("FtpPassword", "<FTP_PASSWORD>")
            ' InitSrv comes after both account settings are written to wrich.config.
            sBiz.sSpxxMod.InitSrv()
            Environment.CurrentDirectory = strHere
            sBiz.sUserMod.CheckUpdateFile()
            ' Unpacking should leave only the stored files in strHere, with the archives removed,
            ' as the final assertion checks.
            sBiz.sUserMod.UnrarHelpFile(strHere)
            sBiz.sUserMod.UnrarOfficeFiles(strHere)
        Finally
            Environment.CurrentDirectory = strOldDir
            ftp.Kill() : ftp.WaitForExit()
        End Try
        '压缩文件已删除, 只剩解压出的文件
        Assert.Equal(mRars.Select(Function(arr) arr(1) & "=" & arr(2)).OrderBy(Function(s) s),
                     Directory.GetFiles(strHere).Select(Function(f) Path.GetFileName(f) & "=" & File.ReadAllText(f)).OrderBy(Function(s) s))
    End Sub
End Class
