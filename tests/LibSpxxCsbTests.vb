Imports PCLASS_B001.pub
Imports libSpxx

'clsTCsb settings (scopes and their aliases, sign-in defaults) and the customer display clsTLED
Public Class LibSpxxCsbTests

    '新的数据库(SQLite文件或MariaDB), 表由clsTSpxx.CheckTableAndColumnsByDefine建立
    Private Shared Function NewCsb(ByVal strEngine As String) As clsTCsb
        Dim db As clsTDb
        If strEngine = "sqlite" Then
            Dim strFile As String = Path.Combine(Path.GetTempPath(), "csb-" & Guid.NewGuid().ToString("N") & ".mdb")
            File.WriteAllBytes(strFile, New Byte() {})
            Dim mdb As New clsTMdb
            mdb.ConnToAccess(strFile, "admin", "")
            db = mdb
        Else
            CreateDatabase("csbtest")
            Dim sql As New clsTSql
            sql.ConnToSQLServer(MariaDbConnString("csbtest"))
            db = sql
        End If
        Dim sSpxx As New clsTSpxx
        sSpxx.initSpxx(EnumDbType.DbTypeAccess, db)
        sSpxx.CheckTableAndColumnsByDefine()
        Dim sCsb As New clsTCsb
        sCsb.init(EnumDbType.Mdb, db, Nothing)
        Return sCsb
    End Function

    <Theory>
    <InlineData("sqlite")>
    <InlineData("mariadb")>
    Public Sub SettingMeetsUnderItsScopeAliases(ByVal strEngine As String)
        Dim sCsb As clsTCsb = NewCsb(strEngine)
        sCsb.InsertGlobalParaMemo("cbkShowLED.Checked", "False", clsTCsb.EffectRange.Common)
        sCsb.InsertGlobalParaMemo("cbkShowLED.Checked", "True", clsTCsb.EffectRange.Common)
        Assert.Equal("True", sCsb.GetGlobalParaMemo("cbkShowLED.Checked", clsTCsb.EffectRange.全部))
        sCsb.InsertGlobalParaMemo("bAutoBak", "True")
        Assert.Equal("True", sCsb.GetGlobalParaMemo("bAutoBak", clsTCsb.EffectRange.All))

        sCsb.InsertGlobalParaMemo("SSM_SQM", "abc", clsTCsb.EffectRange.所有用户)
        Assert.Equal("abc", sCsb.GetGlobalParaMemo("SSM_SQM", clsTCsb.EffectRange.ComputerName))
        Assert.Equal("", sCsb.GetGlobalParaMemo("SSM_SQM", clsTCsb.EffectRange.全部))

        sCsb.gVvId = "1001"
        sCsb.InsertGlobalParaMemo("ckbFlowLow.Checked", "True", clsTCsb.EffectRange.RedBuildCurrentUser)
        Assert.Equal("True", sCsb.GetGlobalParaMemo("ckbFlowLow.Checked", clsTCsb.EffectRange.RedBuildCurrentUser))
        sCsb.gVvId = "1002"
        Assert.Equal("", sCsb.GetGlobalParaMemo("ckbFlowLow.Checked", clsTCsb.EffectRange.RedBuildCurrentUser))
        Assert.Equal("", sCsb.GetGlobalParaMemo("ckbFlowLow.Checked"))
    End Sub

    <Fact>
    Public Sub SignInDefaultsRoundTrip()
        Dim sCsb As clsTCsb = NewCsb("sqlite")
        Assert.Null(sCsb.GetVVUserRange())
        Assert.Empty(sCsb.GetVVCoRange())
        sCsb.SetProgramTypeDefault(EnumAppType.SpxxVipBack)
        sCsb.SetVVUserIdDefault("1001")
        sCsb.SetVVUserIdDefault("1002")
        sCsb.SetVVCoIdDefault("C01")
        sCsb.SetNewVVUserInfo("1001", "old")
        sCsb.SetNewVVUserInfo("1001", "enc")
        Assert.Equal(EnumAppType.SpxxVipBack, sCsb.GetProgramTypeDefault())
        Assert.Equal("1002", sCsb.GetVVUserIdDefault())
        Assert.Equal({"1001", "1002"}, sCsb.GetVVUserRange().OrderBy(Function(s) s))
        Assert.Equal({"C01"}, sCsb.GetVVCoRange())
        Assert.Equal("enc", CStr(sCsb.GetVVUserInfos()("1001")))
    End Sub

    <Fact>
    Public Sub NoDatabaseAnswersEmpty()
        Dim sCsb As New clsTCsb
        sCsb.init(EnumDbType.DbTypeAccess, Nothing, Nothing)
        sCsb.init(EnumDbType.DbTypeAccess, New Object, Nothing)
        Assert.Equal("", sCsb.GetGlobalParaMemo("DBDATETIME"))
        Assert.Equal("", sCsb.GetGlobalParaMemo("missing", clsTCsb.EffectRange.ComputerName))
        Assert.NotNull(sCsb.GetVVCoRange())
    End Sub

    <Fact>
    Public Sub DisplayShowsAmountOnSerialPort()
        Dim info As New ProcessStartInfo("socat", "-d -d pty,raw,echo=0 pty,raw,echo=0")
        info.UseShellExecute = False
        info.RedirectStandardError = True
        Dim sConfig As New clsTConfig
        Using p As Process = Process.Start(info)
            Try
                Dim lstPty As New List(Of String)
                While lstPty.Count < 2
                    Dim strLine As String = p.StandardError.ReadLine()
                    Assert.NotNull(strLine)
                    If strLine.Contains("PTY is ") Then lstPty.Add(strLine.Substring(strLine.IndexOf("PTY is ") + 7).Trim())
                End While
                sConfig.SetConfigValue("COM1", lstPty(0))
                Using fsFar As New FileStream(lstPty(1), FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                    Dim sLed As New clsTLED
                    Assert.True(sLed.Init(1))
                    sLed.Connect()
                    Assert.True(sLed.ShowLEDState(clsTLED.LEDState.在线) > 0)
                    sLed.ShowLEDCurry("12.50")
                    Dim strExpect As String = Chr(27) & "QA12.50" & vbCr
                    Dim strGot As String = ""
                    Dim buf(255) As Byte
                    While Not strGot.Contains(strExpect)
                        Dim readTask = fsFar.ReadAsync(buf, 0, buf.Length)
                        Assert.True(readTask.Wait(5000) AndAlso readTask.Result > 0, "display got: " & strGot)
                        strGot &= Text.Encoding.ASCII.GetString(buf, 0, readTask.Result)
                    End While
                End Using
            Finally
                sConfig.SetConfigValue("COM1", "")
                p.Kill()
            End Try
        End Using
    End Sub
End Class
