Imports System.Windows.Forms
Imports bizSpxx.pub
Imports libSpxx
Imports PCLASS_B001.pub

'data check and clean-up, backup, settings, tabs, ads, background sync
<Collection("biz")>
Public Class JobsSystemTests

    '旧版本留下的商品 (名称未加密)
    Private Shared Sub AddSpxx(ByVal strCzid As String, ByVal strSplb As String, ByVal strSptm As String, ByVal strSpmc As String, ByVal oUser As Object)
        ' Writes straight into the local table with the name as plain text. @p4 fills both CO_ID
        ' and VV_ID, so DBNull.Value leaves both columns null.
        LocalDb().ExecuteSql("insert into 商品信息 (操作ID, 所属类别, 商品条码, 商品名称, CO_ID, VV_ID) values (@p0, @p1, @p2, @p3, @p4, @p4)", strCzid, strSplb, strSptm, strSpmc, oUser)
    End Sub

    <Fact>
    Public Sub ChecksAndCleansProductData()
        Dim sBiz As clsTBizSpxx = BizAccess
        SignedIn(sBiz)
        ' Cleans the data first, so the check below reports only the three rows added here.
        sBiz.bizDbDataDealData()
        Dim strId As String = New clsTComm().GetCZID("311")
        Dim strLb As String = "类" & NewCode()
        ' Three faulty rows: category "05", an "S" ID of a different length, and a null user. The
        ' last two use a category missing from the category list.
        AddSpxx(strId & "A", "05", strId & "A", "旧类别", "c")
        AddSpxx("S" & NewCode(), strLb, strId & "B", "短ID", "c")
        AddSpxx(strId & "C", strLb, strId & "C", "无用户", DBNull.Value)

        Dim rCheck As clsTResult.rltDbDataDeal = sBiz.bizDbDataCheckData()
        Assert.Equal(1, rCheck.iReturn)
        For Each strMsg As String In {"部分商品的商品类别不正确", "部分商品的ID长度不规范", "部分商品的用户信息为空", "商品类别中没有'" & strLb & "'"}
            Assert.Contains(strMsg, rCheck.strReturn)
        Next

        Dim rDeal As clsTResult.rltDbDataDeal = sBiz.bizDbDataDealData()
        Assert.Equal(1, rDeal.iReturn)
        ' Exactly three "完成数据清理条数:1" lines, one per faulty row, and the missing category is added.
        ' A second check then starts with "未发现需要清理的数据".
        Assert.Equal(3, Text.RegularExpressions.Regex.Matches(rDeal.strReturn, "完成数据清理条数:1\r\n").Count)
        Assert.Contains("商品类别中已添加分类'" & strLb & "'", rDeal.strReturn)
        rCheck = sBiz.bizDbDataCheckData()
        Assert.StartsWith("未发现需要清理的数据" & vbCrLf, rCheck.strReturn)
        Assert.DoesNotContain("商品类别中没有", rCheck.strReturn)
    End Sub

    <Fact>
    Public Sub BacksUpAndReinitialisesTheDatabase()
        Dim sBiz As clsTBizSpxx = BizAccess
        SignedIn(sBiz)
        Assert.Equal(EnumAppType.Client, sBiz.AppType)
        Dim sCsb As clsTCsb = sBiz.sSpxxMod.sCsb
        sCsb.InsertGlobalParaMemo("DbBackupPath", "")
        ' With the stored path emptied, initialisation picks a folder, and the test expects it to
        ' exist. The backup then saves that path, the period of 24 and the 30 days as settings.
        Dim strPath As String = sBiz.bizDbDataInitDbBackupPath()
        Assert.True(Directory.Exists(strPath))
        Assert.Equal(1, sBiz.bizDbDataBackup(strPath, True, 24D, 30D))
        Assert.Equal(strPath, sCsb.GetGlobalParaMemo("DbBackupPath"))
        Assert.Equal("24|30", sCsb.GetGlobalParaMemo("iBakPeriod") & "|" & sCsb.GetGlobalParaMemo("iDelDays"))

        '自动备份要做了(没有上次备份的时间), 但注册检查发现未注册后它不做
        sCsb.InsertGlobalParaMemo("sBackupTime", "")
        Assert.True(sBiz.bizSoftRegCheckSsmReg().bShowRegForm)
        Assert.Equal(-1, sBiz.AppInfo.iSoftReg)
        Assert.Equal(0, sBiz.bizBackDealDataAutoDBBackup(0))
        Assert.Empty(Directory.GetFiles(strPath, "*.dat"))

        '初始化: 先把ydsale.mdb复制到备份文件夹, 再清空业务记录 (排队的SQL)
        Assert.Equal(1, sBiz.bizSpPosAddUserSaleSkill())
        ' Initialisation leaves one "_preinit.dat" copy in the backup folder and an empty DBSQL
        ' table.
        Assert.Equal(1, sBiz.bizDbDataInitDb(1))
        Assert.Single(Directory.GetFiles(strPath, "ydsale*_preinit.dat"))
        Assert.Equal(0L, CLng(LocalDb().ExecuteScalar("select count(*) from DBSQL")))
    End Sub

    <Fact>
    Public Sub SettingsRoundTripPerControl()
        Dim sBiz As clsTBizSpxx = BizAccess
        SignedIn(sBiz)
        Dim sCsb As clsTCsb = sBiz.sSpxxMod.sCsb
        '别的测试(收银、客显)也读这些全门市的设置: 测完恢复
        Dim strKeys() As String = Controls().Select(Function(c) c.Name & If(TypeOf c Is ButtonBase, ".Checked", ".Text")).ToArray()
        Dim strOld() As String = strKeys.Select(Function(k) sCsb.GetGlobalParaMemo(k)).ToArray()
        Try
            'SSM设置: 没有选择流程时不保存 (没有保存过的复选框读出为选中)
            Dim c As Control() = Controls()
            ' With no flow option selected, saving returns 0. Loading afterwards shows c(0) and
            ' c(1) checked.
            Assert.Equal(0, Ssm(sBiz, c, True))
            c = Controls() : Ssm(sBiz, c, False)
            Assert.Equal("True True", Shown(c, 0, 1))
            c = Controls()
            ' CObj makes Checked late-bound, because the array is typed as Control. c(1) is
            ' ckbFlowMid and c(10) is rbtFlowHigh.
            CObj(c(1)).Checked = True : CObj(c(10)).Checked = True
            c(11).Text = "小票抬头" : c(17).Text = "LPT1" : c(18).Text = "COM1" : c(19).Text = "58mm"
            Assert.Equal(14, Ssm(sBiz, c, True))
            Assert.Equal(8, Pos(sBiz, c, True))   'POS设置
            c = Controls() : Ssm(sBiz, c, False) : Pos(sBiz, c, False)
            ' Checks the loaded state at indices 0, 1, 2, 7, 9, 10 and 15, and the texts at 11,
            ' 17, 18 and 19, against what was saved.
            Assert.Equal("False True False False False True 小票抬头 False LPT1 COM1 58mm", Shown(c, 0, 1, 2, 7, 9, 10, 11, 15, 17, 18, 19))
        Finally
            For i As Integer = 0 To strKeys.Length - 1
                sCsb.InsertGlobalParaMemo(strKeys(i), strOld(i))
            Next
        End Try
    End Sub

    '设置窗口的控件 (名称即设置的代码, 都未选中): 0-14 SSM设置, 15-19 和 8, 11, 12 POS设置
    Private Shared Function Controls() As Control()
        Dim lst As New List(Of Control)
        ' Twenty names in fixed order; their indices are the ones Ssm, Pos and Shown use.
        For Each s As String In ("ckbFlowLow ckbFlowMid ckbFlowHigh cbxSubmitKcxx cbxSubmitXsxx ckbDisablePrice cbkChangeDate ckbDisAnyPrice ckbDownSpxx " &
                                 "rbtFlowMid rbtFlowHigh txtPosPrnTitle txtPosPrnTail txtSendToVV txtQryPwd cbkOpenBox cbkShowLED cbxPrint cbxScreen cbxPrintType").Split(" "c)
            Dim c As Control = New CheckBox
            If s.StartsWith("txt") Then c = New TextBox
            If s.StartsWith("rbt") Then c = New RadioButton
            ' Checked before each Add, so only indices 17–19 become ComboBoxes. The earlier "cbx"
            ' names at 3 and 4 stay CheckBoxes.
            If lst.Count >= 17 Then c = New ComboBox
            c.Name = s
            lst.Add(c)
        Next
        Return lst.ToArray()
    End Function

    Private Shared Function Ssm(ByVal sBiz As clsTBizSpxx, ByVal c As Control(), ByVal bSave As Boolean) As Integer
        If bSave Then Return sBiz.bizCfgSaveLocalSsmConfig(c(0), c(1), c(2), c(3), c(4), c(5), c(6), c(7), c(8), c(9), c(10), c(11), c(12), c(13), c(14))
        ' Loading takes c(0)…c(13); c(14) is passed only when saving.
        Return sBiz.bizCfgLoadLocalSsmConfig(c(0), c(1), c(2), c(3), c(4), c(5), c(6), c(7), c(8), c(9), c(10), c(11), c(12), c(13))
    End Function

    Private Shared Function Pos(ByVal sBiz As clsTBizSpxx, ByVal c As Control(), ByVal bSave As Boolean) As Integer
        ' POS settings use c(8), c(15)–c(19), c(11) and c(12), so c(8), c(11) and c(12) are shared
        ' with the SSM settings.
        If bSave Then Return sBiz.bizCfgSaveLocalPosConfig(c(8), c(15), c(16), c(17), c(18), c(19), c(11), c(12))
        Return sBiz.bizCfgLoadLocalPosConfig(c(8), c(15), c(16), c(17), c(18), c(19), c(11), c(12))
    End Function

    '复选框和单选框: 是否选中; 其它: 文字
    Private Shared Function Shown(ByVal c As Control(), ByVal ParamArray idx() As Integer) As String
        Return String.Join(" ", idx.Select(Function(i) If(TypeOf c(i) Is ButtonBase, CStr(CObj(c(i)).Checked), c(i).Text)))
    End Function

    <Fact>
    Public Sub ChildFormsInTheMainWindowTabs()
        Dim sBiz As clsTBizSpxx = BizAccess
        Using frmMain As New Form
            Dim tc As New TabControl With {.Dock = DockStyle.Fill}
            frmMain.Controls.Add(tc)
            ' The main form is shown so that its tab pages and child forms exist as real windows.
            frmMain.Show()
            Dim frmSpxx As New Form With {.Text = "商品管理"}
            Assert.Equal(1, sBiz.bizMainFormAddChildForm(tc, frmSpxx))
            Assert.Equal(1, sBiz.bizMainFormAddChildForm(tc, New Form With {.Text = "销售查询"}))
            Assert.Equal(2, tc.TabCount)
            Assert.Same(tc.TabPages(0), frmSpxx.Parent)
            '再次打开: 选中它已有的页
            Assert.Equal(1, sBiz.bizMainFormAddChildForm(tc, New Form With {.Text = "商品管理"}))
            Assert.Equal(2, tc.TabCount)
            Assert.Equal(0, tc.SelectedIndex)
            '替换第二页的窗体
            Dim frmOld As Control = tc.TabPages(1).Controls(0)
            Dim frmHyxx As New Form With {.Text = "会员管理"}
            ' Replacing the form on page 1 disposes the old form and parents the new one to that
            ' page. A later add with the same Text is then matched to page 1.
            Assert.Equal(1, sBiz.bizMainFormReplaceChildForm(tc, 1, frmHyxx))
            Assert.True(frmOld.IsDisposed)
            Assert.Same(tc.TabPages(1), frmHyxx.Parent)
            Assert.Equal(1, sBiz.bizMainFormAddChildForm(tc, New Form With {.Text = "会员管理"}))
            Assert.Equal(2, tc.TabCount)
        End Using
    End Sub

    <Fact>
    Public Sub AdsInRegisteredBrowsers()
        Dim strAd As String = "http://shopnet.example/ads/" & NewCode()
        ' Adds one horizontal and one vertical ad on the server before sign-in, and sign-in is
        ' expected to load both into AppInfo.
        VVServer().ExecuteSql("insert into ADSDEFINE (ADTYPE, URL, SORTNO) values ('HOR', @p0, 1), ('VER', @p1, 1)", strAd & "h.html", strAd & "v.html")
        Dim sBiz As clsTBizSpxx = BizAccess
        SignedIn(sBiz)
        Assert.Contains(strAd & "h.html", sBiz.AppInfo.lstHorAds.ToArray())
        Assert.Contains(strAd & "v.html", sBiz.AppInfo.lstVerAds.ToArray())
        Dim strErrLog As String = mTraceFile.Replace("TraceLog", "ErrorLog")
        ' Remembers the error log's current length, so only entries written during this test are
        ' read at the end.
        Dim iErr As Integer = If(File.Exists(strErrLog), CInt(New FileInfo(strErrLog).Length), 0)
        Using f As New Form
            Dim wbHor As New WebBrowser With {.Width = 468, .Height = 60}
            Dim wbVer As New WebBrowser With {.Width = 120, .Height = 600}
            f.Controls.Add(wbHor) : f.Controls.Add(wbVer)
            f.Show()
            Dim iBefore As Integer = sBiz.bizAdsCheckIsRunning()
            sBiz.bizAdsSetAdsense(wbHor)
            sBiz.bizAdsSetAdsense(wbVer)
            ' Setting up both browsers raises the count by 2. After one is disposed, bizAdsRunning
            ' brings it back to one above the start.
            Assert.Equal(iBefore + 2, sBiz.bizAdsCheckIsRunning())
            wbVer.Dispose()
            sBiz.bizAdsRunning()
            Assert.Equal(iBefore + 1, sBiz.bizAdsCheckIsRunning())
        End Using
        '导航没有出错 (Mono的WebBrowser没有浏览器引擎, 但调用要能运行)
        Dim strNew As String = If(File.Exists(strErrLog), Text.Encoding.UTF8.GetString(File.ReadAllBytes(strErrLog).Skip(iErr).ToArray()), "")
        Assert.DoesNotContain("bizAds", strNew)
    End Sub

    <Fact>
    Public Sub BackgroundSyncAtEachCount()
        Dim strStamp As String = NewCode()
        Dim strMailTo As String = "syncto" & strStamp & "@shopnet.example"
        Dim sCrypt As New PCLASS_C001.pub.clsTCryptStr
        ' Stores an encrypted mail-server setting plus the target address and both send flags;
        ' Finally removes the two send flags again.
        Define("MAILSRV", sCrypt.EncryptString("x;syncfrom" & strStamp & ";pass;False"), "MAILTO", strMailTo, "SENDTRACE", "1", "SENDERROR", "1")
        Try
            Dim sBiz As clsTBizSpxx = BizAccess
            Dim strVV As String = SignedIn(sBiz)
            Dim vv As clsTSql = VVServer()
            Dim strSptm As String = "SYN" & strStamp
            AddSpxx(New clsTComm().GetCZID("311"), "零称类", strSptm, "同步商品", strVV)
            Assert.Equal(1, sBiz.bizSpPosAddUserSaleSkill())
            vv.ExecuteSql("update VVUSERS set VV_MAIL=@p1 where VV_ID=@p0", strVV, strMailTo)
            Using smtp As New SmtpServer
                Dim iCount As Integer = 0
                ' The same iCount variable is passed on each call, and the inline comments name
                ' the step each call is expected to run, 0 to 4 in order.
                Assert.Equal(0, sBiz.bizBackDealData(iCount))   '0: 邮件设置
                Assert.Equal(0, sBiz.bizBackDealData(iCount))   '1: 用户资料, 登录信息
                Assert.Equal(strMailTo, sBiz.sUserMod.gVvUserInfo.VV_MAIL)
                ' The local cache holds the encrypted user property string under the VV ID.
                Assert.Equal(sCrypt.EncryptString(sBiz.sUserMod.sVVUser.GetUserPropStr(sBiz.sUserMod.gVvUserInfo)), sBiz.sSpxxMod.sCsb.GetVVUserInfos()(strVV))
                Dim row As DataRow = vv.GetDataTable("select LogVer, WORKGROUP from VVUSERS where VV_ID=@p0", strVV).Rows(0)
                Assert.Equal(sBiz.AppInfo.sAppNameType & "1.0.0.0", row("LogVer"))
                Assert.Equal(strVV, row("WORKGROUP"))
                Assert.Equal(0, sBiz.bizBackDealData(iCount))   '2: 日志邮件, 排队的SQL
                ' Two mails from the syncfrom address to the user's address. The SQL queued
                ' earlier has run by now, which sets GRADE to 1.
                Assert.Equal(2, smtp.Mails().Count(Function(m) m.Contains(strMailTo) AndAlso m.Contains("syncfrom" & strStamp & "@")))
                Assert.Equal(1, CInt(vv.ExecuteScalar("select GRADE from VVUSERS where VV_ID=@p0", strVV)))
                Assert.Equal(0, sBiz.bizBackDealData(iCount))   '3: 商品名称加密
                ' Step 3 stores the encrypted name locally. A second encryption pass returns 0,
                ' and step 4 uploads the product so the server view shows the plain name.
                Assert.Equal(sCrypt.EncryptString("同步商品"), LocalDb().ExecuteScalar("select 商品名称 from 商品信息 where 商品条码=@p0", strSptm))
                Assert.Equal(0, sBiz.sSpxxMod.sSpxx.DoEncryptLocalSpxxSpmc())   '已加密的名称不再加密
                Assert.Equal(0, sBiz.bizBackDealData(iCount))   '4: 上传本地商品
                Assert.Equal("同步商品", vv.ExecuteScalar("select 商品名称 from VW_SPXX where 商品条码=@p0 and VV_ID=@p1", strSptm, strVV))
            End Using
        Finally
            VVServer().ExecuteSql("delete from GLOBALDEFINE where NAME in ('SENDTRACE', 'SENDERROR')")
        End Try
    End Sub
End Class
