Imports PCLASS_B001.pub
Imports PCLASS_B001.pub.Tools
Imports PCLASS_C001.pub
Imports libUser

'DMail的内容: 一个不在libUser中的DataSet类型 (如libSpxx.dsSpxx)
Public Class dsMailTest
    Inherits DataSet

    ''' <summary>
    ''' Each name in the list is a column, with a type after a colon where one is given; the mail
    ''' test reads 商品名称 and 预设售价 back after sending.
    ''' </summary>
    Public ReadOnly 商品信息 As New clsTDataTable(Of DataRow)("商品信息", "操作ID,商品名称,预设售价:Decimal,操作时间:DateTime")

    Public Sub New()
        DataSetName = "dsMailTest"
        ' The table is added to Tables, so it is carried when the DataSet is sent as mail content.
        Tables.Add(商品信息)
    End Sub
End Class

'libUser.clsTVVReg against the VV server's replacement (stubs/vvserver.sql), and clsTUpdate (the
'FTP server on port 21: in the collection "biz" with the other tests that serve on fixed ports)
<Collection("biz")>
Public Class LibUserTests
    ''' <summary>
    ''' One shared instance serves every test in the class; NewVVReg runs SetVVConnection before
    ''' creating it.
    ''' </summary>
    Private Shared ReadOnly sVVReg As clsTVVReg = NewVVReg()
    ''' <summary>
    ''' Every new user gets this password, and the sign-in tests pass it unchanged.
    ''' </summary>
    Private Const PWD As String = "ENC-PWD"

    Private Shared Function NewVVReg() As clsTVVReg
        SetVVConnection()
        Return New clsTVVReg
    End Function

    '新用户 (由InsertVVUser注册), 返回VV号
    Private Shared Function NewUser(ByVal iGolds As Integer) As String
        Dim dr As dsVVUser.VVUSERSRow = New dsVVUser().VVUSERS.NewVVUSERSRow
        ' The CZ_ID from GetCZID("REG") also builds the mail address, so each new user has a
        ' different one.
        dr.CZ_ID = New clsTComm().GetCZID("REG")
        dr.VV_NAME = "test"
        dr.VV_PWD = PWD
        dr.VV_MAIL = dr.CZ_ID & "@shopnet.example"
        dr.GOLDS = iGolds
        dr.USERGROUP = "wpos"
        ' The value InsertVVUser returns is used as the new user's VV number.
        Return sVVReg.InsertVVUser(dr)
    End Function

    Private Shared Function GetGolds(ByVal strVVId As String) As Integer
        ' GOLDS is read from the first row of a fresh info DataSet for that VV number.
        Return sVVReg.GetVVUserInfoByVVId(New dsVVUserInfo, strVVId).VVUSERS(0).GOLDS
    End Function

    <Fact>
    Public Sub SignInFillsTheRowAndRefusesAWrongPassword()
        Dim strVV As String = NewUser(30)
        Dim row As dsVVUser.VVUSERSRow = New dsVVUser().VVUSERS.NewVVUSERSRow
        ' A wrong password returns False and leaves the row unfilled, so VV_ID stays null.
        Assert.False(sVVReg.CheckPassAndGetUserInfo(row, strVV, "ENC-WRONG"))
        Assert.True(row.IsNull("VV_ID"))
        ' The right password of this wpos user is still refused by CheckAdminPass.
        Assert.False(sVVReg.CheckAdminPass(row, strVV, PWD))
        Assert.True(sVVReg.CheckPassAndGetUserInfo(row, strVV, PWD))
        ' VV_ID is a decimal whose text form equals the VV number, with no decimal part.
        Assert.Equal(CDec(strVV), row.VV_ID)
        Assert.Equal(30, row.GOLDS)
        Assert.Equal(strVV, row.VV_ID.ToString)
    End Sub

    <Fact>
    Public Sub UserPropertyStringRoundTrips()
        Dim row As dsVVUser.VVUSERSRow = New dsVVUser().VVUSERS.NewVVUSERSRow
        ' Eight columns are set and VV_NAME is left null; CONT holds ; = and %, which must come
        ' through the property string unchanged.
        row.VV_ID = 10123D : row.VV_PWD = PWD : row.VV_MAIL = "a@b.example" : row.GOLDS = 27
        row.REMAIN = 99 : row.GRADE = 3 : row.WORKGROUP = "CO1" : row.CONT = "电话;1=2 %"
        Dim sEncry As New clsTCryptStr
        ' The property string goes through encryption and decryption as when stored, then is
        ' parsed into a new row.
        Dim strStored As String = sEncry.EncryptString(sVVReg.GetUserPropStr(row))
        Dim row2 As dsVVUser.VVUSERSRow = sVVReg.GetUserPropRow(sEncry.DecryptString(strStored), New dsVVUser().VVUSERS.NewVVUSERSRow)
        For Each col As String In {"VV_ID", "VV_PWD", "VV_MAIL", "GOLDS", "REMAIN", "GRADE", "WORKGROUP", "CONT"}
            Assert.Equal(row(col), row2(col))
        Next
        Assert.True(row2.IsNull("VV_NAME"))
        ' Text that does not parse gives a row whose VV_PWD is "" rather than an exception.
        Assert.Equal("", sVVReg.GetUserPropRow("garbage", New dsVVUser().VVUSERS.NewVVUSERSRow).VV_PWD)
    End Sub

    <Fact>
    Public Sub DMailIsSentListedReadAsItsTypeAndDeleted()
        Dim strFrom As String = NewUser(0)
        Dim strTo As String = NewUser(0)
        Dim dsData As New dsMailTest
        dsData.商品信息.Rows.Add("311X", "可乐", 2.5D, New Date(2024, 5, 6, 7, 8, 9))
        ' Sending to the VV number 1 is expected to return 0, and sending to the new user 1.
        Assert.Equal(0, sVVReg.SendDMail(strFrom, "1", dsData, clsTVVReg.DMailType.SpxxData, ""))
        Assert.Equal(1, sVVReg.SendDMail(strFrom, strTo, dsData, clsTVVReg.DMailType.SpxxData, "memo"))

        Dim dsList As New dsDmail
        ' GetDMail returns the DataSet it was given and lists by type, so SpxsData finds no mail
        ' and SpxxData finds the one sent.
        Assert.Same(dsList, sVVReg.GetDMail(dsList, strTo, clsTVVReg.DMailType.SpxsData))
        Assert.Equal(0, dsList.DMAIL.Rows.Count)
        sVVReg.GetDMail(dsList, strTo, clsTVVReg.DMailType.SpxxData)
        Assert.Equal(1, dsList.DMAIL.Rows.Count)
        Assert.Equal(clsTVVReg.DMailType.SpxxData, CType(dsList.DMAIL(0).Item("DTYPE"), clsTVVReg.DMailType))
        Dim iCount As Integer
        Assert.True(sVVReg.GetDMailCount(strTo, iCount) >= 0)
        Assert.Equal(1, iCount)

        Dim strCzid As String = CStr(dsList.DMAIL(0).Item("CZID"))
        ' The content comes back as the sender's own type dsMailTest, with 预设售价 still the Decimal
        ' 2.5.
        Dim dsGot As dsMailTest = CType(sVVReg.GetDMailContent(strCzid), dsMailTest)
        Assert.Equal(1, dsGot.商品信息.Rows.Count)
        Assert.Equal("可乐", dsGot.商品信息(0)("商品名称"))
        Assert.Equal(2.5D, dsGot.商品信息(0)("预设售价"))

        Assert.Equal(1, sVVReg.DelDMail(strCzid))
        ' The list had one row before; after deleting, the same DataSet is expected to hold none,
        ' so GetDMail replaces the rows rather than adding to them.
        Assert.Equal(0, sVVReg.GetDMail(dsList, strTo, clsTVVReg.DMailType.SpxxData).DMAIL.Rows.Count)
    End Sub

    '消息如bizTalkSendMsg所写
    Private Shared Function SendTalk(ByVal strFrom As String, ByVal strTo As String, ByVal strText As String) As Integer
        Dim ds As New dsWdxx
        Dim dr As dsWdxx.文档信息Row = ds.文档信息.New文档信息Row
        dr.操作ID = New clsTComm().GetCZID("321")
        ' Both VV numbers are wrapped in commas, e.g. ",A,B,", so a like '%,A,%' filter matches
        ' whole numbers only and A = 1001 does not match 11001.
        dr.操作员 = "," & strFrom & "," & strTo & ","
        dr.操作时间 = Now
        dr.处理状态 = 0
        dr.父节点ID = "1611"
        dr.共享等级 = 1
        dr.节点类型 = 1
        dr.删除 = False
        dr.内容 = strText
        dr.所有人 = strFrom
        dr.标题 = "消息:" & strFrom & " TO " & strTo
        dr.修改人员 = strFrom
        dr.修改时间 = Date.Now.ToString
        ds.文档信息.Add文档信息Row(dr)
        Return sVVReg.InsertQry(dr)
    End Function

    <Fact>
    Public Sub TalkListHoldsOnlyTheUsersMessagesNewestFirst()
        Dim strA As String = NewUser(0), strB As String = NewUser(0), strC As String = NewUser(0)
        Assert.Equal(1, SendTalk(strA, strB, "first"))
        Assert.Equal(1, SendTalk(strB, strA, "second"))
        Assert.Equal(1, SendTalk(strC, strB, "other"))
        ' The filter finds A's sent and received messages but not C to B; 操作ID desc puts the later
        ' GetCZID first, so "second" comes before "first", and a limit of 1 keeps one row.
        Dim ds As DataSet = sVVReg.GetVVTalkList(New DataSet, 25, "操作员 like '%," & strA & ",%'", "操作ID desc")
        Assert.Equal({"second", "first"}, (From r As DataRow In ds.Tables(0).Rows Select CStr(r("内容"))).ToArray)
        Assert.Equal(1, sVVReg.GetVVTalkList(New DataSet, 1, "操作员 like '%," & strA & ",%'", "操作ID desc").Tables(0).Rows.Count)
        Dim iCount As Integer
        ' GetTlkCount is expected to give 1 for A, while the list holds 2 messages.
        sVVReg.GetTlkCount(strA, iCount)
        Assert.Equal(1, iCount)
    End Sub

    <Fact>
    Public Sub SpendsChargeGoldsAndTheFilterKeepsTheLast30Days()
        Dim strVV As String = NewUser(10)
        ' Downloading one goods record costs 1 gold: 10 becomes 9.
        Assert.Equal(1, sVVReg.AddSpends_DownSpxxOne(strVV, "6901234567890"))
        Assert.Equal(9, GetGolds(strVV))
        ' A spend 40 days old is written directly, so the 30-day filter has a row to leave out.
        sVVReg.sDataVV.ExecuteSql("insert into VVSPENDS (VV_ID,SPTYPE,GOLDS,CrDate) values (@p0,'old',1,now() - interval 40 day)", strVV)
        '许可证付款: VV币不够时不扣不记
        Assert.Equal(0, sVVReg.AddSpends_SoftReg(strVV, 3000, "SSSM_VIP", 3))
        Assert.Equal(9, GetGolds(strVV))

        Dim ds As New dsVVSpend
        ' The getdate()-30 filter is expected to return only the DownSpxxOne spend, without the
        ' 40-day row or the refused payment.
        ds.Merge(sVVReg.GetVVSpend(ds, "vv_id='" & strVV & "' and CrDate >getdate()-30 "))
        Assert.Equal(1, ds.VW_VVSPENDS.Rows.Count)
        Assert.Equal("DownSpxxOne", ds.VW_VVSPENDS.Rows(0)("SPTYPE"))
    End Sub

    <Fact>
    Public Sub PrepaidCardRaisesTheGoldsOnce()
        Dim strVV As String = NewUser(30)
        Dim strCard As String = Guid.NewGuid.ToString("N")
        sVVReg.sDataVV.ExecuteSql("insert into CARDINFO (CARDNO,CARDPWD,CardValue) values (@p0,'ENC-CARD',50)", strCard)
        Dim row As dsCardInfo.CARDINFORow = New dsCardInfo().CARDINFO.NewCARDINFORow
        ' Card passwords are compared case-sensitively: ENC-card fails where ENC-CARD passes.
        Assert.False(sVVReg.CheckCardPass(row, strCard, "ENC-card"))
        Assert.True(sVVReg.CheckCardPass(row, strCard, "ENC-CARD"))
        Assert.Equal(50, row.CardValue)

        Dim ds As New dsVVUserInfo
        Assert.Equal(30, sVVReg.GetVVUserInfoByVVId(ds, strVV).VVUSERS(0).GOLDS)
        ' FillCard adds the CardValue 50 to the user's 30 golds, giving 80; a second FillCard
        ' returns False and the password check then fails, so the golds stay 80.
        Assert.True(sVVReg.FillCard(row, strVV))
        Assert.Equal(80, sVVReg.GetVVUserInfoByVVId(ds, strVV).VVUSERS(0).GOLDS)
        Assert.False(sVVReg.FillCard(row, strVV))
        Assert.False(sVVReg.CheckCardPass(row, strCard, "ENC-CARD"))
        Assert.Equal(80, GetGolds(strVV))
    End Sub

    <Fact>
    Public Sub LicenceChecksRefuse()
        '注册码如bizSoftRegGetZcmV2所做
        Dim strSn As String = sVVReg.EnRegCodeV2(sVVReg.GetSQMV2("SSSM"))
        ' The register code is four lines (product, end date, edition, serial) encrypted as a
        ' whole; GetRegZcmInfo must give back the serial and the end date.
        Dim strZcm As String = New clsTCryptStr().EncryptString("SSSM" & vbCrLf & "2099-12-31" & vbCrLf & "VIP" & vbCrLf & strSn)
        Dim stru As clsTVVReg.struZCM = sVVReg.GetRegZcmInfo(strZcm)
        Assert.Equal(strSn, stru.strSnCode)
        Assert.Equal("2099-12-31", stru.strEndDate)
        ' Even with an end date far ahead and the computer's own serial, IsSoftRegByZcmV2 is
        ' expected to refuse.
        Assert.False(sVVReg.IsSoftRegByZcmV2("SSSM", "VIP", strZcm))

        ' From an empty input the trial number starts with fifteen zeros, and feeding that number
        ' in again keeps that start.
        Dim strTrial As String = sVVReg.DescRegNumV2("")
        Assert.StartsWith("000000000000000", strTrial)
        Assert.StartsWith("000000000000000", sVVReg.DescRegNumV2(strTrial))
    End Sub

    <Fact>
    Public Sub SendSmsLandsInTheOutbox()
        Dim strVV As String = NewUser(0)
        ' A random mobile number keeps the outbox rows of this run apart from earlier runs.
        Dim strMobile As String = "139" & New Random().Next(10000000, 99999999)
        Assert.DoesNotContain("出错", sVVReg.SendSms("验证码:123456", strMobile, strVV, PWD))
        ' With a wrong password the result contains 出错, and only the first message is expected in
        ' SMSOUTBOX.
        Assert.Contains("出错", sVVReg.SendSms("验证码:654321", strMobile, strVV, "ENC-WRONG"))
        Dim dt As DataTable = sVVReg.sDataVV.GetDataTable("select CONTENT from SMSOUTBOX where VV_ID=@p0 and MOBILE=@p1", strVV, strMobile)
        Assert.Equal({"验证码:123456"}, (From r As DataRow In dt.Rows Select CStr(r(0))).ToArray)
    End Sub

    <Fact>
    Public Sub UpdateFileMeFetchesMissingAndChangedFiles()
        Dim strServed As String = NewDir("ftp")
        Dim strHere As String = NewDir("here")
        ' The served folder gets a down subfolder to match the remote path /down/ given to
        ' clsTFtp.
        Directory.CreateDirectory(Path.Combine(strServed, "down"))
        File.WriteAllText(Path.Combine(strServed, "down", "SPOS.rar"), "new archive")
        File.WriteAllText(Path.Combine(strServed, "down", "same.txt"), "server")
        File.WriteAllText(Path.Combine(strServed, "down", "size.txt"), "longer on the server")
        ' same.txt has the same length on both sides ("server" and "local!" are both 6
        ' characters), so it is expected to keep its local text; size.txt differs (5 against 20)
        ' and is fetched, as is the missing SPOS.rar.
        File.WriteAllText(Path.Combine(strHere, "same.txt"), "local!")
        File.WriteAllText(Path.Combine(strHere, "size.txt"), "short")

        ' StartServer returns once port 21 accepts connections, so the client does not connect too
        ' early.
        Dim ftp As Process = StartServer("-m pyftpdlib -i 127.0.0.1 -p 21 -u upd -P updpwd -d " & strServed, 21)
        Dim strOldDir As String = Environment.CurrentDirectory
        Try
            ' The FTP settings are set before clsTUpdate is created.
            Call New clsTFtp().Init("www.vendor.example", "/down/", "upd", "updpwd", 21)
            ' UpdateFileMe works in the current directory, so that is switched to strHere and
            ' restored in Finally even when the update throws.
            Environment.CurrentDirectory = strHere
            Call New clsTUpdate().UpdateFileMe()
        Finally
            Environment.CurrentDirectory = strOldDir
            ' The server is killed and waited for, so port 21 is free for the next test of the biz
            ' collection.
            ftp.Kill()
            ftp.WaitForExit()
        End Try
        Assert.Equal("new archive", File.ReadAllText(Path.Combine(strHere, "SPOS.rar")))
        Assert.Equal("local!", File.ReadAllText(Path.Combine(strHere, "same.txt")))
        Assert.Equal("longer on the server", File.ReadAllText(Path.Combine(strHere, "size.txt")))
    End Sub
End Class
