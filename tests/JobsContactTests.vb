Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Imports bizSpxx.pub
Imports PCLASS_B001.pub
Imports libSpxx
Imports libUser

'DMail, contacts, contacts CSV, support mails, queued mails and SMS
<Collection("biz")>
Public Class JobsContactTests

    '手工输入的联系人
    Private Shared Function Manual(ByVal sBiz As clsTBizSpxx, ByVal strName As String, ByVal strMobile As String) As dsVVInfo
        ' Builds one contact row with a new id from GetVVInfoNewVVID, the given name and mobile,
        ' and empty strings in the other columns.
        Dim ds As New dsVVInfo
        ds.VVINFO.Rows.Add(sBiz.sSpxxMod.sSpxx.GetVVInfoNewVVID, strName, "", strMobile, "", "", "")
        Return ds
    End Function

    <Theory>
    <InlineData(EnumDbType.DbTypeAccess)>
    <InlineData(EnumDbType.DbTypeSqlServer)>
    Public Sub DMailSendsListsDownloadsAndDeletes(ByVal dbType As EnumDbType)
        Dim sBiz As clsTBizSpxx = Biz(dbType)
        ' Both users start with 10 golds, so the balances checked later show the cost: two sends
        ' bring the sender to 8, and two downloads bring the receiver to 8.
        Dim strFrom As String = NewVVUser(10), strTo As String = NewVVUser(10)
        Assert.Equal(DialogResult.OK, SignIn(sBiz, strFrom))
        '两个商品, 只勾选第一个; 发两次
        Dim dsSpxx As New dsSpxx
        Dim strCzid() As String = {New clsTComm().GetCZID("DMA"), New clsTComm().GetCZID("DMB")}
        For Each strId As String In strCzid
            ' Each product's CZ_ID fills both the first and third columns, so the two can be told
            ' apart after download.
            dsSpxx.商品信息.Rows.Add(strId, "w", strId, "DM", Nothing, Nothing, Nothing, 5, 3)
        Next
        Dim gridSpxx As DataGridView = GridOf(dsSpxx.商品信息, True)
        ' Only row 0 is checked, so each send carries the first product alone; the asserts after
        ' download confirm the second never arrives.
        gridSpxx.Rows(0).Cells("colSelect").Value = True
        Assert.Equal(1, sBiz.bizDMailSendSpxxToVVUser(strTo, gridSpxx, dsSpxx, True, "m").iReturn)
        Assert.Equal(1, sBiz.bizDMailSendSpxxToVVUser(strTo, gridSpxx, dsSpxx, True, "m").iReturn)
        ' 10 − 8: one gold per send.
        Assert.Equal(8, Golds(strFrom))
        '卖给对方的销售单 (对方的进货)
        Dim dsSpxs As New dsSpxs
        Dim strXsd As String = New clsTComm().GetCZID("XSD")
        dsSpxs.POS销售单.Rows.Add(strXsd, 6, 6, Nothing, Nothing, Now, Today, 0, strFrom, Nothing, strFrom)
        dsSpxs.POS销售商品.Rows.Add(strXsd & "1", strCzid(0), "DM", 3, 1, 3, 2, 6, strXsd)
        ' The sale goes straight through SendDMail as SpxsData, a type the receiver lists
        ' separately from SpxxData.
        Assert.Equal(1, sBiz.sUserMod.sVVUser.SendDMail(strFrom, strTo, dsSpxs, clsTVVReg.DMailType.SpxsData, ""))

        Assert.Equal(DialogResult.OK, SignIn(sBiz, strTo))
        Dim dsDmail As New dsDmail
        Dim grid As DataGridView = GridOf(dsDmail.DMAIL)
        Dim lbl As New ToolStripStatusLabel
        Assert.Equal(1, sBiz.bizDMailDoDmailList(dsDmail, clsTVVReg.DMailType.SpxxData, grid))
        ' Two rows, one SpxxData mail per send.
        Assert.Equal(2, grid.RowCount)
        grid.Rows(0).Cells("colSelect").Value = True
        Assert.Equal(1, sBiz.bizDMailDoDmailDownload(dsDmail, grid, lbl))
        Assert.True(sBiz.sSpxxMod.sSpxx.IsExistLocalSpxxFindByCzid(Nothing, strCzid(0)))
        Assert.False(sBiz.sSpxxMod.sSpxx.IsExistLocalSpxxFindByCzid(Nothing, strCzid(1)))
        Assert.Equal(1, sBiz.bizDMailDoDmailList(dsDmail, clsTVVReg.DMailType.SpxsData, grid))
        grid.Rows(0).Cells("colSelect").Value = True
        Assert.Equal(1, sBiz.bizDMailDoDmailDownload(dsDmail, grid, lbl))
        ' The downloaded sale becomes the receiver's purchase, so the last purchase price of the
        ' first product is the line's unit price, 3.
        Assert.Equal(3D, sBiz.sSpxxMod.sSpxx.GetLocalSpcgLastPriceBySpCzid(strCzid(0)))
        Assert.Equal(8, Golds(strTo))
        Assert.Equal(1, sBiz.bizDMailDoDmailList(dsDmail, clsTVVReg.DMailType.SpxxData, grid))
        grid.Rows(0).Cells("colSelect").Value = True
        Assert.Equal(1, sBiz.bizDMailDoDmailDelete(dsDmail, grid, lbl))
        ' Listing returns 0 once no SpxxData mail is left for the receiver.
        Assert.Equal(0, sBiz.bizDMailDoDmailList(dsDmail, clsTVVReg.DMailType.SpxxData, grid))
    End Sub

    <Theory>
    <InlineData(EnumDbType.DbTypeAccess)>
    <InlineData(EnumDbType.DbTypeSqlServer)>
    Public Sub ContactsTreeSearchAddFilterDelete(ByVal dbType As EnumDbType)
        Dim sBiz As clsTBizSpxx = Biz(dbType)
        Dim db As clsTSql = VVServer()
        ' strCo gets a mail and a mobile so that the supplier list and the keyword filter below
        ' can find it; strFriend and strRemote get neither.
        Dim strCo As String = NewVVUser(0, "co@shop.example", "13800000001"), strFriend As String = NewVVUser(), strRemote As String = NewVVUser()
        Dim strCoName As String = "co" & strCo
        ' IS_SUPPLIER 1 puts strCo under the supplier node. strFriend's company row has no flag,
        ' so it lands under friends.
        db.ExecuteSql("insert into VVCOINFO (VV_ID, CO_NAME, CO_BUSI, IS_SUPPLIER) values (@p0, @p1, 'w', 1)", strCo, strCoName)
        db.ExecuteSql("insert into VVUSERINFO (VV_ID, VV_PROTECT) values (@p0, 0)", strCo)
        db.ExecuteSql("insert into VVCOINFO (VV_ID, CO_NAME) values (@p0, @p1)", strFriend, "shop" & strFriend)
        SignedIn(sBiz)

        '从搜索结果的表格加入, 从服务器加入 (再加被拒绝), 手工加入 (同名被拒绝)
        Dim dsCo As New DataSet, dsUser As New DataSet
        Assert.Equal(1, sBiz.bizFriendSearchVVCoInfo(dsCo, strCoName))
        ' Row 0 of the company search result is selected, and the table name tells the add which
        ' columns to read.
        Assert.Equal(1, sBiz.bizFriendAddVVUser(GridOf(dsCo.Tables("VVCOINFO"), False, 0), "VVCOINFO"))
        Assert.True(sBiz.bizFriendSearchVVUser(dsUser, strFriend) >= 1)
        Dim dtUser As DataTable = dsUser.Tables("VVUSERS")
        ' The search can return several users, so the friend's row is found by its 帐号 value. The
        ' id is numeric, so it goes unquoted in the filter.
        Assert.Equal(1, sBiz.bizFriendAddVVUser(GridOf(dtUser, False, dtUser.Rows.IndexOf(dtUser.Select("帐号=" & strFriend)(0))), "VVUSERS"))
        '资料公开而没有公司资料的用户
        Dim strOpen As String = NewVVUser(0, "open@shop.example")
        db.ExecuteSql("insert into VVUSERINFO (VV_ID, VV_PROTECT) values (@p0, 0)", strOpen)
        Assert.True(sBiz.bizFriendSearchVVUser(dsUser, strOpen) >= 1)
        dtUser = dsUser.Tables("VVUSERS")
        Assert.Equal(1, sBiz.bizFriendAddVVUser(GridOf(dtUser, False, dtUser.Rows.IndexOf(dtUser.Select("帐号=" & strOpen)(0))), "VVUSERS"))
        Dim dsRemote As dsVVUserInfo = sBiz.sUserMod.sVVUser.GetVVUserInfoByVVId(New dsVVUserInfo, strRemote)
        Assert.Equal(1, sBiz.bizFriendAddVVCoFromRemote(dsRemote).iReturn)
        ' Adding the same remote user a second time returns 0.
        Assert.Equal(0, sBiz.bizFriendAddVVCoFromRemote(dsRemote).iReturn)
        Dim strManual As String = New clsTComm().GetCZID("MAN")
        Assert.Equal(1, sBiz.bizFriendAddVVCoManual(Manual(sBiz, strManual, "")))
        Assert.Equal(0, sBiz.bizFriendAddVVCoManual(Manual(sBiz, strManual, "")))

        '供应商和好友的树, 节点的联系人
        Dim tv As New TreeView
        ' SelectedNode is set first because bizFriendGetListToNodeChild fills the selected node,
        ' and that node's key picks the contact group.
        tv.SelectedNode = tv.Nodes.Add("VV_SUPPLIER", "S")
        ' Supplier children are keyed by company name, whereas the friend children below are keyed
        ' by VV id.
        Assert.True(sBiz.bizFriendGetListToNodeChild(tv) >= 1 AndAlso tv.SelectedNode.Nodes.ContainsKey(strCoName))
        '没有设置供应商和生产商标志的联系人(手工加入的, 没有公司资料的)在好友中
        tv.SelectedNode = tv.Nodes.Add("VV_FRIEND", "F")
        Assert.True(sBiz.bizFriendGetListToNodeChild(tv) >= 3 AndAlso tv.SelectedNode.Nodes.ContainsKey(strFriend) AndAlso tv.SelectedNode.Nodes.ContainsKey(strRemote))
        ' The manual contact is checked by node text, not by key.
        Assert.Contains(strManual, tv.SelectedNode.Nodes.Cast(Of TreeNode).Select(Function(n) n.Text))
        Dim dsNode As New dsVVInfo
        Assert.Equal(1, sBiz.bizFriendGetDsVVInfoByNodeName("VV_SUPPLIER", dsNode))
        ' Selecting both strCo and strFriend and joining VV_ID with VV_MAIL must give exactly
        ' strCo followed by its mail. This proves strFriend is absent from the supplier list and
        ' strCo's mail was copied over.
        Assert.Equal(strCo & "co@shop.example", String.Concat(dsNode.VVINFO.Select("VV_ID in (" & strCo & "," & strFriend & ")").Select(Function(r) r("VV_ID").ToString & r("VV_MAIL").ToString)))

        '过滤, 删除
        Dim dsAll As New dsVVInfo, tbl As DataTable = Nothing
        ' An empty node name loads every contact, which the filter and the delete below work on.
        Assert.Equal(1, sBiz.bizFriendGetDsVVInfoByNodeName("", dsAll))
        Assert.Equal(1, sBiz.bizFriendFilterByKeyword("13800000001", dsAll, tbl))
        ' VV_ID is a decimal column, hence CDec.
        Assert.Equal(CDec(strCo), tbl.Rows(0)("VV_ID"))
        ' The friend's row is selected by VV_ID before deletion, and the check below confirms it
        ' is gone from the local data.
        Assert.Equal(1, sBiz.bizFriendDeleteContactData(GridOf(dsAll.VVINFO, False, dsAll.VVINFO.Rows.IndexOf(dsAll.VVINFO.Select("VV_ID=" & strFriend)(0))), dsAll))
        Assert.False(sBiz.sSpxxMod.sSpxx.IsExistVVInfoByVVId(strFriend))
    End Sub

    <Fact>
    Public Sub ContactsExportTemplateAndImportWithMapping()
        Dim sBiz As clsTBizSpxx = BizAccess
        SignedIn(sBiz)
        Dim strTag As String = New clsTComm().GetCZID("CSV")
        ' The address contains a comma, so the export must wrap it in quotes, as checked below.
        Dim dsVVInfo As dsVVInfo = Manual(sBiz, "A" & strTag, "13900000009")
        dsVVInfo.VVINFO(0).CO_ADDR = "北京路1号,2楼"
        Assert.Equal(1, sBiz.bizFriendAddVVCoManual(dsVVInfo))
        ' Reloading into the same dataset makes the export work on the rows as stored.
        Assert.Equal(1, sBiz.bizFriendGetDsVVInfoByNodeName("", dsVVInfo))
        Dim strFile As String = ""
        ' strFile starts empty and is set by the export to the path it wrote.
        Assert.Equal(1, sBiz.bizFriendExportContactDataToCsv(dsVVInfo, strFile))
        Assert.Contains("A" & strTag & ",13900000009,", File.ReadAllText(strFile))
        Assert.Contains(",""北京路1号,2楼"",", File.ReadAllText(strFile))
        Assert.Equal(1, sBiz.bizFriendExportContactMbForCsv())
        Assert.StartsWith("姓名,移动电话,", File.ReadAllText(Path.Combine(sBiz.AppInfo.strLocalAppPath, "联系人模板.csv")))

        'Excel存的CSV (GB2312), 列的顺序不同; 已有的联系人不再导入
        Dim strCsv As String = Path.Combine(Path.GetTempPath(), strTag & ".csv")
        ' Code page 936 is the GB2312 family. The header order differs from the template, only the
        ' first row has a company, and the last row repeats the existing A contact.
        File.WriteAllLines(strCsv, New String() {"公司名称,联系人姓名,手机(移动),电子邮件", "甲,B" & strTag & ",137,b@shop.example", ",C" & strTag & ",138,", ",A" & strTag & ",139,"}, Text.Encoding.GetEncoding(936))
        Dim dsCsv As New DataSet
        Assert.Equal(1, sBiz.bizFriendImportContactFromCsv(strCsv, dsCsv))
        ' Seven combo boxes receive the CSV's column mapping, one per contact field.
        Dim cbx() As ComboBox = Enumerable.Range(0, 7).Select(Function(i) New ComboBox).ToArray()
        Assert.Equal(1, sBiz.bizFriendImportContactShowFields(dsCsv, cbx(0), cbx(1), cbx(2), cbx(3), cbx(4), cbx(5), cbx(6)))
        ' Field 0 is matched to 联系人姓名 and field 5 to the mobile column, while field 4 finds no
        ' matching header and stays empty.
        Assert.Equal("联系人姓名|手机(移动)|", cbx(0).Text & "|" & cbx(5).Text & "|" & cbx(4).Text)
        Assert.Equal(1, sBiz.bizFriendImportContactIntoDb(dsCsv, New ToolStripProgressBar, New RichTextBox, cbx(0), cbx(1), cbx(2), cbx(3), cbx(4), cbx(5), cbx(6)))
        Dim dsNew As dsVVInfo = sBiz.sSpxxMod.sSpxx.GetVVInfo(New dsVVInfo, "VV_NAME like '%" & strTag & "'")
        ' A from the manual add plus B and C from the file gives 3, so A was not imported a second
        ' time.
        Assert.Equal(3, dsNew.VVINFO.Rows.Count)
        Assert.Single(dsNew.VVINFO.Select("VV_NAME='B" & strTag & "' and VV_MOBILE='137' and CO_NAME='甲' and VV_MAIL='b@shop.example'"))
    End Sub

    '收件人和标题 (Mono把标题写成 =?utf-8?Q?…?=)
    Private Shared Function SentOf(ByVal strMail As String) As String
        ' Takes the Subject header with its folded continuation lines, then strips each
        ' =?utf-8?Q?…?= wrapper and the whitespace after it, leaving the Q-encoded text.
        Dim strSubject As String = Regex.Replace(Regex.Match(strMail, "^Subject: (.*(\r?\n[ \t].*)*)", RegexOptions.Multiline).Groups(1).Value, "=\?utf-8\?Q\?([^?]*)\?=\s*", "$1", RegexOptions.IgnoreCase)
        ' Q decoding: an underscore becomes a space, =XX becomes that byte, and any other
        ' character becomes its own code. The bytes are then read as UTF-8, so =?utf-8?Q?P_1?=
        ' gives "P 1". The recipient comes from the X-RcptTo header.
        Return Regex.Match(strMail, "X-RcptTo: (\S+)").Groups(1).Value & " " & Text.Encoding.UTF8.GetString(Regex.Matches(strSubject.Replace("_", " "), "=([0-9A-F]{2})|.").Cast(Of Match).Select(Function(c) If(c.Groups(1).Success, Convert.ToByte(c.Groups(1).Value, 16), CByte(AscW(c.Value)))).ToArray())
    End Function

    <Fact>
    Public Sub SupportMailsAndQueuedMailsAndSms()
        Dim sBiz As clsTBizSpxx = BizAccess
        Dim db As clsTSql = VVServer()
        ' The mail server setting is stored encrypted, like the connection strings; MAILTO is the
        ' address the help mails go to.
        Define("MAILSRV", New PCLASS_C001.pub.clsTCryptStr().EncryptString("x;user;pass;False"), "MAILTO", "help@shop.example")
        ' The user's own mail address receives the memo mail and the send reports checked below.
        Dim strVV As String = NewVVUser(0, "me@shop.example", "13600000001")
        Assert.Equal(DialogResult.OK, SignIn(sBiz, strVV))
        sBiz.bizBackDealData(0)
        '历史日志: 昨天的ErrorLog选中, 五天前的和TraceLog不选
        Dim iDays() As Integer = {-1, -5, -1}
        ' Each file is named with a log prefix and a yyyyMMdd date, in the trace file's folder;
        ' iDays gives yesterday, five days ago and yesterday.
        Dim strOld() As String = {"ErrorLog_", "ErrorLog_", "TraceLog_"}.Select(Function(s, i) Path.Combine(Path.GetDirectoryName(clsTTrace.mTraceFile), s & Today.AddDays(iDays(i)).ToString("yyyyMMdd") & ".txt")).ToArray()
        For i As Integer = 0 To 2
            File.WriteAllText(strOld(i), "Error")
            ' The write time is set to noon of the same day, so it falls well inside that date.
            File.SetLastWriteTime(strOld(i), Today.AddDays(iDays(i)).AddHours(12))
        Next
        '今天的ErrorLog早于TraceLog写入, 也随历史日志发送
        clsTTrace.TraceError(New ApplicationException("support mail"))
        clsTTrace.TraceInformation("support mail")
        Dim strMine As String = Path.Combine(NewDir("mine"), "mine.txt")
        File.WriteAllText(strMine, "mine")

        Using smtp As New SmtpServer
            Assert.Equal(1, sBiz.bizHelpSendLogMail().iReturn)
            ' With these arguments only yesterday's ErrorLog is attached, as the asserts below
            ' show. The five-day-old ErrorLog and the TraceLog are left out.
            Assert.Equal(1, sBiz.bizHelpSendHisLogMail(2, False, True).iReturn)
            Assert.Equal(1, sBiz.bizHelpSendSupportMail("P1", "x").iReturn)
            Assert.Equal(1, sBiz.bizHelpSendMeMail("memo", "x", New String() {strMine}).iReturn)
            Assert.Equal(1, sBiz.bizHelpUserQuestion("Q1", "Q2").iReturn)
            ' Queued mails and SMS are put on the lists directly; their senders return 0, where
            ' the direct sends above return 1.
            sBiz.lstMailList = New List(Of Net.Mail.MailMessage) From {New Net.Mail.MailMessage("a@shop.example", "c1@shop.example", "sale", "x")}
            Assert.Equal(0, sBiz.bizHelpSendMails())
            sBiz.lstMobileList = New List(Of SmsMessage) From {New SmsMessage With {.Mobile = "13600000002", .Content = "day"}}
            Assert.Equal(0, sBiz.bizHelpSendSmss())

            Dim strMails() As String = smtp.Mails()
            ' Each mail is reduced to recipient and subject, so it can be found regardless of the
            ' order the maildir lists files.
            Dim strSent() As String = strMails.Select(AddressOf SentOf).ToArray()
            Dim strVVs As String = "help@shop.example VV" & strVV
            ' The trace log is sent as a copy whose name is the trace file's name plus .copy.
            Assert.Contains(Path.GetFileName(clsTTrace.mTraceFile) & ".copy", strMails(Array.IndexOf(strSent, strVVs & "用户发送的定位日志(TraceLog)")))
            Dim strHis As String = strMails(Array.IndexOf(strSent, strVVs & "用户发送(ErrorLog)"))
            Assert.Contains(Path.GetFileName(strOld(0)), strHis)
            Assert.DoesNotContain(Path.GetFileName(strOld(1)), strHis)
            Assert.DoesNotContain(Path.GetFileName(strOld(2)), strHis)
            ' Each expected mail must arrive exactly once, including the two success reports sent
            ' after the queued mail and SMS.
            For Each strOne As String In {strVVs & "技术支持:P1", strVVs & "技术支持:用户" & strVV & "提交疑问需要解答,数据提交结果:1", "me@shop.example memo",
                                          "c1@shop.example sale", "help@shop.example 所有的邮件发送成功:sale", "me@shop.example 所有的短信发送成功:day"}
                Assert.Single(strSent, strOne)
            Next
        End Using
        '发送后附件的文件已关闭: 错误日志可以续写, 用户的文件可以再写
        Dim strMark As String = "mark-" & Guid.NewGuid().ToString()
        clsTTrace.TraceError(New ApplicationException(strMark))
        ' Appending to today's ErrorLog works only if sending no longer holds the attached file
        ' open.
        Assert.Contains(strMark, File.ReadAllText(clsTTrace.mTraceFile.Replace("TraceLog_", "ErrorLog_")))
        File.WriteAllText(strMine, "again")
        ' The old logs are removed so that later runs do not attach them.
        For Each strFile As String In strOld
            File.Delete(strFile)
        Next
        ' The user question is also saved on the VV server with content Q2, and the SMS is queued
        ' in SMSOUTBOX for this user.
        Assert.Equal(1L, CLng(db.ExecuteScalar("select count(*) from 文档信息 where 所有人=@p0 and 父节点ID='1601' and 内容='Q2'", strVV)))
        Assert.Equal(1L, CLng(db.ExecuteScalar("select count(*) from SMSOUTBOX where VV_ID=@p0 and MOBILE='13600000002' and CONTENT='day'", strVV)))
    End Sub
End Class
