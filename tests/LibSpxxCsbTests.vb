Imports PCLASS_B001.pub
Imports libSpxx

'clsTCsb settings (scopes and their aliases, no database) and the customer display clsTLED (in the
'collection "biz": the customer display test of JobsPosTests sets the same COM1 in wrich.config)
<Collection("biz")>
Public Class LibSpxxCsbTests

    '新的数据库 (TestEnv.NewSpxx) 上的设置
    Private Shared Function NewCsb(ByVal strEngine As String) As clsTCsb
        ' NewSpxx fills db through ByRef, so db already holds the fresh database when init
        ' receives it; init is given the Mdb kind whichever engine is under it.
        Dim db As clsTDb = Nothing
        NewSpxx(strEngine, db)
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
        ' The same key is inserted twice under Common and the second value is expected to win;
        ' reading it under 全部 is expected to return that Common value.
        sCsb.InsertGlobalParaMemo("cbkShowLED.Checked", "True", clsTCsb.EffectRange.Common)
        Assert.Equal("True", sCsb.GetGlobalParaMemo("cbkShowLED.Checked", clsTCsb.EffectRange.全部))
        sCsb.InsertGlobalParaMemo("bAutoBak", "True")
        Assert.Equal("True", sCsb.GetGlobalParaMemo("bAutoBak", clsTCsb.EffectRange.All))

        ' A value stored under 所有用户 is expected back under ComputerName but not under 全部, so the
        ' first two are treated as one scope and 全部 as another.
        sCsb.InsertGlobalParaMemo("SSM_SQM", "abc", clsTCsb.EffectRange.所有用户)
        Assert.Equal("abc", sCsb.GetGlobalParaMemo("SSM_SQM", clsTCsb.EffectRange.ComputerName))
        Assert.Equal("", sCsb.GetGlobalParaMemo("SSM_SQM", clsTCsb.EffectRange.全部))

        ' RedBuildCurrentUser is keyed by gVvId: a value stored while it is 1001 is not seen after
        ' it changes to 1002, nor under the default scope.
        sCsb.gVvId = "1001"
        sCsb.InsertGlobalParaMemo("ckbFlowLow.Checked", "True", clsTCsb.EffectRange.RedBuildCurrentUser)
        Assert.Equal("True", sCsb.GetGlobalParaMemo("ckbFlowLow.Checked", clsTCsb.EffectRange.RedBuildCurrentUser))
        sCsb.gVvId = "1002"
        Assert.Equal("", sCsb.GetGlobalParaMemo("ckbFlowLow.Checked", clsTCsb.EffectRange.RedBuildCurrentUser))
        Assert.Equal("", sCsb.GetGlobalParaMemo("ckbFlowLow.Checked"))
    End Sub

    <Fact>
    Public Sub NoDatabaseAnswersEmpty()
        Dim sCsb As New clsTCsb
        sCsb.init(EnumDbType.DbTypeAccess, Nothing, Nothing)
        ' init runs twice, first with Nothing and then with a plain Object that is no database;
        ' every read afterwards is expected to answer an empty string, and GetVVCoRange a non-null
        ' value, instead of throwing.
        sCsb.init(EnumDbType.DbTypeAccess, New Object, Nothing)
        Assert.Equal("", sCsb.GetGlobalParaMemo("DBDATETIME"))
        Assert.Equal("", sCsb.GetGlobalParaMemo("missing", clsTCsb.EffectRange.ComputerName))
        Assert.NotNull(sCsb.GetVVCoRange())
    End Sub

    <Fact>
    Public Sub DisplayShowsAmountOnSerialPort()
        ' Leaving the Using block disposes the pair, which clears COM1 in wrich.config and stops
        ' socat.
        Using pty As New PtyPair
            Dim sLed As New clsTLED
            Assert.True(sLed.Init(1))
            sLed.Connect()
            Assert.True(sLed.ShowLEDState(clsTLED.LEDState.在线) > 0)
            sLed.ShowLEDCurry("12.50")
            ' The far end is expected to receive ESC, then QA, the amount and a carriage return;
            ' Received keeps reading until that text appears or one read waits longer than 5
            ' seconds.
            pty.Received(Function(s) s.Contains(Chr(27) & "QA12.50" & vbCr))
        End Using
    End Sub
End Class
