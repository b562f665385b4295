Imports System.Windows.Forms
Imports bizSpxx.pub
Imports PCLASS_B001.pub
Imports libUser

'sign-in, registration, password change, user details, reset codes, licence, prepaid cards and talk through clsTBizSpxx (Access kind), the VV server's replacement and SmtpServer
<Collection("biz")>
Public Class JobsUserTests
    ''' <summary>
    ''' Every test here goes through this one BizAccess instance. Tests that change IsDbReady or
    ''' AppType restore them in Finally blocks, so the other tests see the usual values.
    ''' </summary>
    Private ReadOnly sBiz As clsTBizSpxx = BizAccess

    '如登陆窗口, 不重新检查服务器 (IsDbReady 保持测试设的值)
    Private Function Login(ByVal strVV As String, ByVal strPwd As String, ByRef iRetry As Integer) As DialogResult
        ' Only the VV number, password and retry count vary. The VV number is passed as both the
        ' company and the user ID, and iRetry is updated by reference.
        Return sBiz.bizUserIsPwdChkPassed(Nothing, Nothing, strVV, strVV, strPwd, False, False, True, False, iRetry, "1.0")
    End Function

    '程序的方式初始化邮件: 服务器上的MAILSRV, 后台同步的第一轮
    Private Sub InitMail()
        ' MAILSRV is stored encrypted with clsTCryptStr, in the form the program reads it.
        Define("MAILSRV", New PCLASS_C001.pub.clsTCryptStr().EncryptString("x;jobs;pass;False"))
        ' The first round of background sync takes in the mail setting before anything is mailed.
        sBiz.bizBackDealData(0)
    End Sub

    '收到的邮件: 信头和 (base64) 解码的正文
    Private Shared Function MailTexts(ByVal smtp As SmtpServer) As String()
        ' Each raw mail is split at the first blank line (LF LF) and its headers are kept. If the
        ' mail mentions base64 anywhere, the rest is base64-decoded as UTF-8 text; otherwise the
        ' whole raw mail follows the headers again.
        Return smtp.Mails().Select(Function(m) m.Substring(0, m.IndexOf(vbLf & vbLf)) & vbLf & If(m.Contains("base64"),
            Text.Encoding.UTF8.GetString(Convert.FromBase64String(m.Substring(m.IndexOf(vbLf & vbLf)).Trim())), m)).ToArray()
    End Function

    <Fact>
    Public Sub SignsInOnTheServerOrFromTheCacheAndKeepsTheDefaults()
        ' A user signed in with 7 golds. The offline sign-in below must bring back this same 7.
        Dim strVV As String = SignedIn(sBiz, 7)
        ' Reading the defaults is expected to switch the app type from the front login type to the
        ' back one.
        sBiz.AppType = EnumAppType.SpxxNLoginFron
        Dim cbxCo As New ComboBox, cbxUser As New ComboBox
        Dim rlt As clsTResult.rltLoginInfo = sBiz.bizUserGetDefaultValues(cbxCo.Items, cbxUser.Items)
        Assert.Equal({"1", strVV, strVV}, {CStr(rlt.iReturn), rlt.strVVUserID, rlt.strVVCoID})
        Assert.True(cbxUser.Items.Contains(strVV) And cbxCo.Items.Contains(strVV))
        Assert.Equal(EnumAppType.SpxxNLoginBack, sBiz.AppType)
        Assert.True(rlt.bBackChecked And rlt.bNorChecked And Not rlt.bFrontChecked)
        '服务器不通时用本机保存的资料
        Try
            ' With IsDbReady false, the sign-in skips the server and uses the details saved
            ' locally from the earlier sign-in.
            sBiz.IsDbReady = False
            Assert.Equal(DialogResult.OK, Login(strVV, "123456", 0))
            Assert.Equal(7, sBiz.sUserMod.gVvUserInfo.GOLDS)
        Finally
            sBiz.IsDbReady = True
        End Try
    End Sub

    <Fact>
    Public Sub WrongPasswordsAreCountedAndTheFifthAborts()
        Dim strVV As String = SignedIn(sBiz)
        Try
            ' The same counting must hold online and offline. Each pass starts from a fresh iRetry
            ' of 0.
            For Each bReady As Boolean In {True, False}
                sBiz.IsDbReady = bReady
                Dim iRetry As Integer = 0
                For i As Integer = 1 To 4
                    ' Each wrong password returns None and raises iRetry by one, from 1 to 4.
                    Assert.Equal(DialogResult.None, Login(strVV, "654321", iRetry))
                    Assert.Equal(i, iRetry)
                Next
                ' The fifth wrong password, with iRetry already at 4, aborts.
                Assert.Equal(DialogResult.Abort, Login(strVV, "654321", iRetry))
            Next
        Finally
            sBiz.IsDbReady = True
        End Try
    End Sub

    <Fact>
    Public Sub AdminSignInNeedsTheAdminGroup()
        Dim strAdmin As String = NewVVUser(), strUser As String = NewVVUser()
        ' The group is set only on the server's VVUSERS row.
        VVServer().ExecuteSql("update VVUSERS set USERGROUP='admin' where VV_ID=@p0", strAdmin)
        Dim iRetry As Integer = 0
        Try
            sBiz.AppType = EnumAppType.SpxxWLoginFron
            Assert.Equal(DialogResult.None, sBiz.bizUserIsPwdChkAdmPassed(Nothing, Nothing, strUser, strUser, "123456", False, False, False, False, iRetry, "1.0"))
            Assert.Equal(1, iRetry)
            ' iRetry still holds 1 from the failed attempt above, and a correct admin sign-in
            ' still passes.
            Assert.Equal(DialogResult.OK, sBiz.bizUserIsPwdChkAdmPassed(Nothing, Nothing, strAdmin, strAdmin, "123456", False, False, False, False, iRetry, "1.0"))
            Assert.Equal(strAdmin, sBiz.sUserMod.gVVUserID)
            '超级管理员登陆只认suadmin组
            sBiz.AppType = EnumAppType.SpxxSLoginFron
            ' Under the super-admin app type, the admin group is no longer enough.
            Assert.Equal(DialogResult.None, sBiz.bizUserIsPwdChkAdmPassed(Nothing, Nothing, strAdmin, strAdmin, "123456", False, False, False, False, iRetry, "1.0"))
        Finally
            ' SpxxNLoginBack is the app type the defaults test expects to end with.
            sBiz.AppType = EnumAppType.SpxxNLoginBack
        End Try
    End Sub

    <Fact>
    Public Sub WithEnableRightOnlyUsersWithTheRightPass()
        Dim strAdmin As String = NewVVUser(), strUser As String = NewVVUser()
        ' VVRIGHT is read from the local database, not the VV server.
        Dim db As clsTDb = LocalDb()
        Try
            db.ExecuteSql("insert into VVRIGHT (VV_ID, RIGHTTYPE) values (@p0, 'ADMIN')", strAdmin)
            ' EnableRight is a global setting for all users. It is set back to NO in Finally so
            ' that other tests sign in without right checks.
            sBiz.sSpxxMod.sCsb.InsertGlobalParaMemo("EnableRight", "YES", libSpxx.clsTCsb.EffectRange.AllUserEftRange)
            SignIn(sBiz, strAdmin)
            Assert.True(sBiz.bizIsUserRightPassed())
            SignIn(sBiz, strUser)
            '拒绝时的提示框由计时器关闭
            Using tm As New Timer With {.Interval = 200}
                ' The refusal shows a modal message box. The timer ticks on the message loop that
                ' the box runs, and closes any open form whose type name is MessageBoxForm, so the
                ' call can return False.
                AddHandler tm.Tick, Sub() Application.OpenForms.Cast(Of Form).Where(Function(f) f.GetType.Name = "MessageBoxForm").ToList().ForEach(Sub(f) f.Close())
                tm.Start()
                Assert.False(sBiz.bizIsUserRightPassed())
            End Using
        Finally
            db.ExecuteSql("delete from VVRIGHT where VV_ID=@p0", strAdmin)
            sBiz.sSpxxMod.sCsb.InsertGlobalParaMemo("EnableRight", "NO", libSpxx.clsTCsb.EffectRange.AllUserEftRange)
        End Try
    End Sub

    <Fact>
    Public Sub RegisteredAccountHasItsGoldsSignsInAndIsMailed()
        Using smtp As New SmtpServer
            InitMail()
            ' GetCZID gives a fresh ID, so each run registers a new address.
            Dim strMail As String = New clsTComm().GetCZID("reg") & "@shopnet.example"
            Dim rlt As clsTResult.rltUserReg = sBiz.bizUserRegByValues("新用户", "13900000000", strMail, "QQ 1", "1.0")
            Assert.Equal(1, rlt.iReturn)
            ' The password follows the six-character label 登陆密码为: in the result text, so +6 skips
            ' the label and Trim drops any spaces around the password.
            Dim strPwd As String = rlt.strReturn.Substring(rlt.strReturn.IndexOf("登陆密码为:") + 6).Trim() '如用户所输入
            ' A new registration starts with 30 golds on the server.
            Assert.Equal(30, Golds(rlt.strVVID))
            Assert.Equal(DialogResult.OK, SignIn(sBiz, rlt.strVVID, strPwd))
            Assert.Contains(MailTexts(smtp), Function(m) m.Contains(strMail) And m.Contains("VV号:" & rlt.strVVID) And m.Contains("用户密码" & strPwd))
        End Using
    End Sub

    <Fact>
    Public Sub PasswordChangeNeedsTheOldOneAndTheNewOneSignsIn()
        Dim strVV As String = SignedIn(sBiz)
        ' A wrong old password returns 0 and leaves the password unchanged, which the next sign-in
        ' checks confirm.
        Assert.Equal(0, sBiz.bizUserChangePassword("111111", "654321", "654321"))
        Assert.Equal(1, sBiz.bizUserChangePassword("123456", "654321", "654321"))
        Assert.Equal(DialogResult.None, SignIn(sBiz, strVV, "123456"))
        Assert.Equal(DialogResult.OK, SignIn(sBiz, strVV, "654321"))
    End Sub

    <Fact>
    Public Sub UserDetailsFillTheListsAndLoadOrCreateTheRows()
        Dim strVV As String = NewVVUser()
        ' The info row is created beforehand with VV_PROTECT -1. Loading must return that value,
        ' while the VVCOINFO row, which doesn't exist yet, is created for the user.
        VVServer().ExecuteSql("insert into VVUSERINFO (VV_ID, VV_PROTECT) values (@p0, -1)", strVV)
        SignIn(sBiz, strVV)
        Dim cbx() As ComboBox = Enumerable.Range(0, 7).Select(Function(i) New ComboBox).ToArray
        Dim dsProtect As New DataSet
        ' The protect table must have a 名称 column and an Integer 值 column, which
        ' bizUserShowUserInfo fills with the three sharing choices.
        dsProtect.Tables.Add("保密").Columns.Add("名称")
        dsProtect.Tables(0).Columns.Add("值", GetType(Integer))
        Dim dsCity As New libSpxx.dsCnCity, dsBusi As New libSpxx.dsDictBusi, dsInfo As New dsVVUserInfo
        Assert.Equal(1, sBiz.bizUserShowUserInfo(cbx(0), cbx(1), cbx(2), cbx(3), cbx(4), cbx(5), cbx(6), dsProtect, dsCity, dsBusi, dsInfo))
        ' Only the first four lists have their item counts checked. The first list starts at the
        ' current year.
        Assert.Equal({101, 12, 31, 121}, cbx.Take(4).Select(Function(c) c.Items.Count))
        Assert.Equal(CStr(Today.Year), cbx(0).Items(0))
        Assert.Equal({"完全共享", "完全保密", "仅联系人可见"}, dsProtect.Tables(0).Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))))
        Assert.Equal(34, dsCity.Tables("CNCITY").Select("COUNTRY='中国'").Length)
        Assert.Single(dsCity.Tables("CNCITY").Select("PROVINCE='广东' and CITY='广州'"))
        Assert.Equal("超市", dsBusi.Tables("DICTBUSI").Rows(0)("BUSI_NAME"))
        Assert.Equal(-1, CInt(dsInfo.VVUSERINFO(0)("VV_PROTECT")))
        Assert.Equal(strVV, CStr(dsInfo.VVCOINFO(0)("VV_ID")))
    End Sub

    <Fact>
    Public Sub ResetCodeGoesByMailOrSmsOnlyToKnownUsers()
        Dim strMail As String = New clsTComm().GetCZID("pwd") & "@shopnet.example"
        ' The random eight-digit suffix makes an eleven-digit mobile number that starts with 138.
        Dim strMobile As String = "138" & New Random().Next(10000000, 99999999)
        Dim strVV As String = NewVVUser(0, strMail, strMobile)
        Dim strCode As String = "", strId As String = ""
        Using smtp As New SmtpServer
            InitMail()
            ' strCode and strId come back by reference: the code sent in the mail and the VV
            ' number found for the address.
            Assert.Equal(1, sBiz.bizHelpSendForgetPwdMail(strMail, strCode, strId).iReturn)
            Assert.Equal(strVV, strId)
            Assert.Contains(MailTexts(smtp), Function(m) m.Contains(strMail) And m.Contains("校验码为:" & strCode))
        End Using
        ' The same variables are overwritten with a new code. That code is expected in the user's
        ' SMSOUTBOX row, not sent directly.
        Assert.Equal(1, sBiz.bizHelpSendForgetPwdMobile(strMobile, strCode, strId).iReturn)
        Assert.Contains(strCode, CStr(VVServer().ExecuteScalar("select CONTENT from SMSOUTBOX where VV_ID=@p0 and MOBILE=@p1", strVV, strMobile)))
        ' An address or number that matches no user returns 0. The mobile test swaps only the 138
        ' prefix for 137.
        Assert.Equal(0, sBiz.bizHelpSendForgetPwdMail("x" & strMail, strCode, strId).iReturn)
        Assert.Equal(0, sBiz.bizHelpSendForgetPwdMobile("137" & strMobile.Substring(3), strCode, strId).iReturn)
    End Sub

    <Fact>
    Public Sub LicenceStaysUnregisteredAndPayingNeedsTheGolds()
        Dim strVV As String = SignedIn(sBiz, 30)
        ' The registration key is stored under a name built from the app name and version type,
        ' per computer.
        Dim strZcmName As String = sBiz.sUserMod.sVVUser.GetZCMName(sBiz.AppInfo.sAppName, sBiz.AppInfo.sVerType)
        ' With no stored key, both checks report that the trial is over.
        Assert.Contains("试用期过", sBiz.bizSoftRegCheckPosReg().strFormText)
        Assert.Contains("试用期过", sBiz.bizSoftRegCheckSsmReg().strFormText)
        Try
            '存着的注册码不被接受
            sBiz.sSpxxMod.sCsb.InsertGlobalParaMemo(strZcmName, "not a key", libSpxx.clsTCsb.EffectRange.ComputerName)
            For Each rlt As clsTResult.rltSoftReg In {sBiz.bizSoftRegCheckPosReg(), sBiz.bizSoftRegCheckSsmReg()}
                Assert.True(rlt.bShowRegForm)
                Assert.Equal(0, rlt.iReturn)
                Assert.EndsWith("(请注册)", rlt.strFormText)
            Next
        Finally
            ' The stored key is cleared in Finally so that other tests see the unregistered state
            ' again.
            sBiz.sSpxxMod.sCsb.InsertGlobalParaMemo(strZcmName, "", libSpxx.clsTCsb.EffectRange.ComputerName)
        End Try
        ' Starting 5 days ago for 3 months, the next end date must be exactly 3 months from today,
        ' at a price of 3000.
        Dim rltSqm As clsTResult.rltSoftReg = sBiz.bizSoftRegGetSqmCode(Today.AddDays(-5).ToString("yyyy-MM-dd"), 3)
        Assert.Equal(1, rltSqm.iReturn)
        Assert.NotEmpty(rltSqm.strSQM)
        Assert.Equal(Today.AddMonths(3).ToString("yyyy-MM-dd"), rltSqm.strNextEndDate)
        Assert.Equal(3000D, Decimal.Parse(rltSqm.strPayMoney))
        ' With only 30 golds, paying 3000 returns 0. No golds are taken and no SOFTREG row is
        ' written.
        Assert.Equal(0, sBiz.bizSoftRegPayForZcm(rltSqm.strSQM, "", rltSqm.strPayMoney, rltSqm.strEndDate, 3).iReturn)
        Assert.Equal(30, Golds(strVV))
        Assert.Equal(0L, CLng(VVServer().ExecuteScalar("select count(*) from SOFTREG where USERVVID=@p0", strVV)))
        Assert.Equal("", sBiz.bizSoftRegGetDownloadZcm())
    End Sub

    <Fact>
    Public Sub PrepaidCardRaisesTheGoldsOnceAndSpendsOf30DaysAreListed()
        Dim strVV As String = SignedIn(sBiz, 30)
        Dim strCard As String = Guid.NewGuid.ToString("N")
        ' The card password is stored encrypted with clsTSafe, while callers pass plain text.
        VVServer().ExecuteSql("insert into CARDINFO (CARDNO, CARDPWD, CardValue) values (@p0, @p1, 50)", strCard, New clsTSafe().EnCrypt("card-pwd"))
        Assert.Equal(-1, sBiz.bizSoftRegFillCardValue(strVV, strCard, "card-bad"))
        ' A correct password adds the card's 50 golds to the 30 already there, giving 80 in the
        ' signed-in user's data.
        Assert.Equal(1, sBiz.bizSoftRegFillCardValue(strVV, strCard, "card-pwd"))
        Assert.Equal(80, sBiz.sUserMod.gVvUserInfo.GOLDS)
        ' A card already used is refused, and the server balance stays at 80.
        Assert.Equal(-1, sBiz.bizSoftRegFillCardValue(strVV, strCard, "card-pwd"))
        Assert.Equal(80, Golds(strVV))

        sBiz.sUserMod.sVVUser.AddSpends_DownSpxxOne(strVV, "6900000000001")
        ' A spend dated 31 days ago falls outside the 30 days that the detail list covers.
        VVServer().ExecuteSql("insert into VVSPENDS (VV_ID, SPTYPE, GOLDS, CrDate) values (@p0, 'old', 1, now() - interval 31 day)", strVV)
        Dim ds As New dsVVSpend
        Assert.Equal(1, sBiz.bizSoftRegShowSpendDetail(ds))
        ' A second fill into the same dataset also returns 1. The first row must be the download
        ' spend, whose memo is the barcode.
        Assert.Equal(1, sBiz.bizSoftRegShowSpendDetail(ds))
        Assert.Equal("6900000000001", ds.VW_VVSPENDS.Rows(0)("SPMEMO"))
    End Sub

    <Fact>
    Public Sub TalkMessageIsSentAndShownInBothHistories()
        Dim strFrom As String = NewVVUser(), strTo As String = NewVVUser()
        SignIn(sBiz, strFrom)
        ' An empty message is refused with 0.
        Assert.Equal(0, sBiz.bizTalkSendMsg("", strTo))
        Assert.Equal(1, sBiz.bizTalkSendMsg("你好 " & strTo, strTo))
        For Each strVV As String In {strFrom, strTo}
            SignIn(sBiz, strVV)
            Dim txtHis As New TextBox With {.Multiline = True}
            ' Both the sender's and the receiver's history must show a line ending in ",sender"
            ' followed by the message on the next line.
            Assert.Equal(1, sBiz.bizTalkShowTalkHis("25", txtHis))
            Assert.Contains("," & strFrom & vbCrLf & "你好 " & strTo, txtHis.Text)
        Next
    End Sub
End Class
