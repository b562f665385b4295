' Business logic for product records (商品信息): adding or editing products in the local database,
' searching them by keyword, deleting selected grid rows, and downloading product data from the
' remote source one item at a time or in bulk through a tree-view filter. The constructor builds
' every helper object; after that, methods reach data only through sSpxxMod (local sSpxx, remote
' sGSpxx, global settings sGCsb) and user state through sUserMod. Each remote download is charged
' to the current user through sUserMod.sVVUser. Several methods skip their message boxes when
' IsTesting is set, and results mostly follow 1 for success, 0 for nothing done or declined, and
' -1 for failure.
Imports PCLASS_B001.pub
Imports libLog
Imports System.Windows.Forms
Imports libSpxx.dsSpxx
Imports libGSpxx.dsVwSpxx
Imports bizSpxx.pub.clsTResult
Imports libSpxx
Imports libGSpxx
Imports Microsoft.Office.Interop


Partial Public Class clsTBizSpxx
    ''' <summary>
    ''' Helper objects, all created in the constructor; the business methods below reach local and
    ''' remote product data through sSpxxMod and the current user through sUserMod.
    ''' </summary>
    Public sConfig As PCLASS_B001.pub.clsTConfig
    Public sUserMod As clsTUserMod
    Public sSpxxMod As clsTSpxxMod
    Public sLog As clsTLog
    Public sComm As PCLASS_B001.pub.clsTComm
    Public sSafe As PCLASS_B001.pub.clsTSafe
    Public sEncry As PCLASS_C001.pub.clsTCryptStr
    Public sMail As PCLASS_B001.pub.clsTMail
    Private wbList As New List(Of WebBrowser)
    Private wbContext As System.Threading.SynchronizationContext
    '###############读写变量######################
    Private newDbType As PCLASS_B001.pub.EnumDbType
    Private newAppType As PCLASS_B001.pub.EnumAppType
    Private newIsTesting As Boolean
    Private newIsBetaTesting As Boolean
    Private newAppInfo As New rltAppInfo
    Private newIsDbReady As Boolean
    '################新建##################
    Private newMailList As List(Of System.Net.Mail.MailMessage)
    Private newMobileList As List(Of SmsMessage)

    ''' <summary>
    ''' Returns 0 when no MAILSRV setting exists, and -1 when the decrypted setting does not split
    ''' into exactly four ';' parts or anything throws. Otherwise it returns the result of
    ''' sMail.InitMail, using parts 1 to 3 as user, password and SSL flag. The server name comes
    ''' from GetWwwDns, not from part 0.
    ''' </summary>
    Private Function bizInitMail() As Integer
        Try
            Dim sMail As String
            ' The setting is stored encrypted, so it is decrypted with sEncry before it is split.
            sMail = sSpxxMod.sGCsb.GetRemoteGlobalDefine("MAILSRV")
            If String.IsNullOrEmpty(sMail) = False Then
                sMail = sEncry.DecryptString(sMail)
                Dim lstMail() As String = sMail.Split(";")
                If lstMail.Length = 4 Then
                    Dim sServer As String
                    Dim sUserid As String
                    Dim sPass As String
                    Dim sSSL As String
                    sServer = sUserMod.sVVUser.GetWwwDns("shopnet.example")
                    sUserid = lstMail(1)
                    sPass = lstMail(2)
                    sSSL = lstMail(3)
                    ' Me is needed because the local variable sMail hides the field of the same
                    ' name inside this method.
                    Return Me.sMail.InitMail(sServer, sUserid, sPass, sSSL)
                Else
                    Return -1
                End If
            Else
                Return 0
            End If
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Order matters here. The helpers are created first, then sGCsb is initialised with the user
    ''' object, and only then are the local data object, local CSB and database, product library and
    ''' log set up with the given database type.
    ''' </summary>
    Public Sub New(ByVal dtMeIn As PCLASS_B001.pub.EnumDbType)
        DbType = dtMeIn
        sConfig = New clsTConfig
        sUserMod = New clsTUserMod
        sSpxxMod = New clsTSpxxMod
        sMail = New clsTMail
        sDataMe = New Object
        sSafe = New PCLASS_B001.pub.clsTSafe
        sEncry = New PCLASS_C001.pub.clsTCryptStr
        sComm = New PCLASS_B001.pub.clsTComm
        sLog = New clsTLog
        MainThread()
        sSpxxMod.sGCsb.init(sUserMod.sVVUser)
        Dim icount As Integer = 0
        ' Polls once a second, at most 10 times (about 10 seconds), until IsDbReadyCount is
        ' nonzero. After the tenth try construction goes on whether the database is ready or not.
        While (sUserMod.sVVUser.IsDbReadyCount = 0 And icount < 10)
            Threading.Thread.Sleep(1000)
            icount += 1
        End While

        bizGetLocalDataObject()
        bizInitLocalCsbAndDb()
        ' sDataMe is passed to InitLib and sLog.init only after bizGetLocalDataObject and
        ' bizInitLocalCsbAndDb have run.
        sSpxxMod.InitLib(dtMeIn, sDataMe, sUserMod)
        sLog.init(dtMeIn, sDataMe)

        Dim sServerIP As String
        sServerIP = sUserMod.sVVUser.GetServerIp
        Console.WriteLine("serverip:" + sServerIP)
    End Sub
    Public Property DbType() As PCLASS_B001.pub.EnumDbType
        Get
            Return newDbType
        End Get
        Set(ByVal value As PCLASS_B001.pub.EnumDbType)
            newDbType = value
        End Set
    End Property
    Public Property AppType() As PCLASS_B001.pub.EnumAppType
        Get
            Return newAppType
        End Get
        Set(ByVal value As PCLASS_B001.pub.EnumAppType)
            newAppType = value
        End Set
    End Property

    Public Property IsTesting() As Boolean
        Get
            Return newIsTesting
        End Get
        Set(ByVal value As Boolean)
            newIsTesting = value
        End Set
    End Property
    Public Property IsBetaTesting() As Boolean
        Get
            Return newIsBetaTesting
        End Get
        Set(ByVal value As Boolean)
            newIsBetaTesting = value
        End Set
    End Property
    Public Property AppInfo() As rltAppInfo
        Get
            Return newAppInfo
        End Get
        Set(ByVal value As rltAppInfo)
            newAppInfo = value
        End Set
    End Property
    Public Property IsDbReady() As Boolean
        Get
            Return newIsDbReady
        End Get
        Set(ByVal value As Boolean)
            newIsDbReady = value
        End Set
    End Property
    Public Property lstMailList() As List(Of System.Net.Mail.MailMessage)
        Get
            Return newMailList
        End Get
        Set(ByVal value As List(Of System.Net.Mail.MailMessage))
            newMailList = value
        End Set
    End Property
    Public Property lstMobileList() As List(Of SmsMessage)
        Get
            Return newMobileList
        End Get
        Set(ByVal value As List(Of SmsMessage))
            newMobileList = value
        End Set
    End Property

#Region "获取程序与本地系统信息" '1.获得产品信息
    ''' <summary>
    ''' Fills the AppInfo object in two passes. The first, by DbType, sets the database label and
    ''' application name; for InternetDb the name depends on AppType, and other app types leave
    ''' strAppName unchanged. The second, by AppType, sets the version label and short codes.
    ''' </summary>
    Private Function bizGetApplicationInfo() As rltAppInfo
        Dim sAppInfo As rltAppInfo = AppInfo
        Select Case DbType
            Case EnumDbType.LocalDb
                sAppInfo.strDbType = "本机数据库"
                sAppInfo.strAppName = "易达SSSM商店管理系统"
            Case EnumDbType.LocalNetDb
                sAppInfo.strDbType = "本地网络数据库"
                sAppInfo.strAppName = "易达NSSM连锁商店管理系统"
            Case EnumDbType.InternetDb
                sAppInfo.strDbType = "互联网数据库"
                Select Case AppType
                    Case EnumAppType.WSSM, EnumAppType.WPOS
                        sAppInfo.strAppName = "易达WSSM网络商店管理系统"
                    Case EnumAppType.VVAD, EnumAppType.WSAD
                        sAppInfo.strAppName = "易达系统管理员管理系统"
                End Select
            Case Else
                sAppInfo.strDbType = "未知数据库"
                sAppInfo.strAppName = "未知管理系统"
        End Select
        ' Unknown app types get empty strings here, so sAppNameType below also comes out empty.
        Select Case AppType
            Case EnumAppType.NSSM
                sAppInfo.strVerType = "易达NPOS普及版" : sAppInfo.sAppName = "NSSM" : sAppInfo.sVerType = "NOR"
            Case EnumAppType.NPOS
                sAppInfo.strVerType = "易达NPOS普及版" : sAppInfo.sAppName = "NPOS" : sAppInfo.sVerType = "NOR"
            Case EnumAppType.WSSM
                sAppInfo.strVerType = "易达WPOS普及版" : sAppInfo.sAppName = "WSSM" : sAppInfo.sVerType = "NOR"
            Case EnumAppType.WPOS
                sAppInfo.strVerType = "易达WPOS普及版" : sAppInfo.sAppName = "WPOS" : sAppInfo.sVerType = "NOR"
            Case EnumAppType.SSSM
                sAppInfo.strVerType = "易达SPOS普及版" : sAppInfo.sAppName = "SSSM" : sAppInfo.sVerType = "NOR"
            Case EnumAppType.SSSMVIP
                sAppInfo.strVerType = "易达SPOS尊贵版" : sAppInfo.sAppName = "SSSM" : sAppInfo.sVerType = "VIP"
            Case EnumAppType.SSSMFRE
                sAppInfo.strVerType = "易达SPOS免费版" : sAppInfo.sAppName = "SSSM" : sAppInfo.sVerType = "FRE"
            Case EnumAppType.SPOS
                sAppInfo.strVerType = "易达SPOS普及版" : sAppInfo.sAppName = "SPOS" : sAppInfo.sVerType = "NOR"
            Case EnumAppType.VVAD
                sAppInfo.strVerType = "易达管理员" : sAppInfo.sAppName = "VVAD" : sAppInfo.sVerType = "NOR"
            Case EnumAppType.WSAD
                sAppInfo.strVerType = "易达超级管理员" : sAppInfo.sAppName = "WSAD" : sAppInfo.sVerType = "NOR"
            Case Else
                sAppInfo.strVerType = "" : sAppInfo.sAppName = "" : sAppInfo.sVerType = ""
        End Select
        ' If a remote lookup throws, the fields set before it keep their values and the partly
        ' filled object is still returned.
        Try
            ' For example, SSSMVIP yields "SSSM" + "VIP" = "SSSMVIP", and NPOS yields "NPOSNOR".
            sAppInfo.sAppNameType = sAppInfo.sAppName + sAppInfo.sVerType
            sAppInfo.strProductVer = GetProductVer()
            sAppInfo.lstHorAds = sSpxxMod.sGCsb.GetAdsHorDefine()
            sAppInfo.lstVerAds = sSpxxMod.sGCsb.GetAdsVerDefine()
            sAppInfo.strAdsPeriod = sSpxxMod.sGCsb.GetRemoteGlobalDefine("ADSPERIOD")

            sAppInfo.sDefaultMailTo = sSpxxMod.sGCsb.GetRemoteGlobalDefine("MAILTO")
            sAppInfo.bSendError = sSpxxMod.sGCsb.GetRemoteGlobalDefineBool("SENDERROR")
            sAppInfo.bSendTrace = sSpxxMod.sGCsb.GetRemoteGlobalDefineBool("SENDTRACE")
            sAppInfo.strLocalAppPath = Environment.CurrentDirectory
        Catch ex As Exception
            clsTTrace.TraceError(ex)
        End Try
        Return sAppInfo
    End Function
    ''' <summary>
    ''' Assembly FullName has the form "Name, Version=a.b.c.d, Culture=..., PublicKeyToken=...".
    ''' Element 1 of the comma split is " Version=a.b.c.d", which is stripped to "a.b.c.d".
    ''' </summary>
    Private Function GetProductVer() As String
        Dim strRet As String = System.Reflection.Assembly.GetExecutingAssembly().FullName
        Dim ret As String() = strRet.Split(",")
        strRet = ret(1)
        strRet = strRet.Replace("Version=", "").Trim()
        Return strRet
    End Function
#End Region

    ''' <summary>
    ''' Collects every missing required field (barcode, name, category), one line each, shows them
    ''' in a single box unless testing, and returns -1. Returns 1 when all three are present.
    ''' </summary>
    Private Function bizSpxxAddSpxxToLocalCheckPara(ByVal strSptm As String, ByVal strSpmc As String, ByVal strSplb As String) As Integer
        Dim sResult As String = ""
        If String.IsNullOrEmpty(strSptm) Then sResult &= "商品条码不能为空" & vbCrLf
        If String.IsNullOrEmpty(strSpmc) Then sResult &= "商品名称不能为空" & vbCrLf
        If String.IsNullOrEmpty(strSplb) Then sResult &= "商品类别不能为空" & vbCrLf
        If sResult.Length > 0 Then
            If IsTesting = False Then MsgBox(sResult, MsgBoxStyle.OkOnly, "提示")
            Return -1
        Else
            Return 1
        End If
    End Function
    ''' <summary>
    ''' growSpxx is the existing row being edited, or Nothing for a new product. In both cases a
    ''' fresh row is built in its own dataset and inserted. When editing, the old record is first
    ''' deleted by its 操作ID, so the edited product keeps the same ID. The bound row growSpxx is
    ''' updated as well so the caller's view shows the new values.
    ''' </summary>
    Public Function bizSpxxAddSpxxToLocal(ByRef growSpxx As dsSpxx.商品信息Row, ByRef growSpxxInsert As dsSpxx.商品信息Row, ByVal strSptm As String, _
                                          ByVal strSpmc As String, ByVal strSplb As String, ByVal strSpjm As String, _
                                          ByVal strSpgg As String, ByVal strSpdw As String, ByVal strCksj As String, _
                                          ByVal strSpys As String, ByVal strSccs As String, ByVal bHyNotjf As Boolean, ByVal strKcxx As String) As rltCommon
        Dim sLibSpxxIn As New dsSpxx

        Dim rReturn As New rltCommon
        ' Returns -1 before anything is touched when validation fails.
        If bizSpxxAddSpxxToLocalCheckPara(strSptm, strSpmc, strSplb) < 1 Then rReturn.iReturn = -1 : Return rReturn
        growSpxxInsert = sLibSpxxIn.商品信息.New商品信息Row

        If Not IsNothing(growSpxx) Then
            ' An edited row with no 操作ID gets a newly generated one, as a new product does.
            If String.IsNullOrEmpty(growSpxx.操作ID) Then
                growSpxxInsert.操作ID = sSpxxMod.sSpxx.GetCzID("311")
            Else
                growSpxxInsert.操作ID = growSpxx("操作ID").ToString
            End If
            growSpxx("所属类别") = strSplb
            growSpxx("商品条码") = strSptm
            growSpxx("商品名称") = strSpmc
            growSpxx("商品简码") = strSpjm
            growSpxx("规格型号") = strSpgg
            growSpxx("商品单位") = strSpdw
            If String.IsNullOrEmpty(strCksj) Then
                ' The bound row takes the raw strings; DataRow converts them to the column types
                ' when they are assigned.
                growSpxx("预设售价") = 0
            Else
                growSpxx("预设售价") = strCksj
            End If
            growSpxx("商品颜色") = strSpys
            growSpxx("生产厂商") = strSccs
            If bHyNotjf = False Then
                growSpxx("是否不积分") = False
            Else
                growSpxx("是否不积分") = True
            End If
            If String.IsNullOrEmpty(strKcxx) Then
                growSpxx("库存下限") = 0
            Else
                growSpxx("库存下限") = strKcxx
            End If
        Else
            growSpxxInsert.操作ID = sSpxxMod.sSpxx.GetCzID("311")
        End If
        growSpxxInsert.所属类别 = strSplb
        growSpxxInsert.商品条码 = strSptm
        growSpxxInsert.商品名称 = strSpmc
        growSpxxInsert.商品简码 = strSpjm
        ' The short code is cut to its first 10 characters; for example, a 12-character code keeps
        ' characters 1 to 10.
        If growSpxxInsert.商品简码.Length > 10 Then growSpxxInsert.商品简码 = growSpxxInsert.商品简码.Substring(0, 10)
        growSpxxInsert.规格型号 = strSpgg
        growSpxxInsert.商品单位 = strSpdw
        If String.IsNullOrEmpty(strCksj) Then
            growSpxxInsert.预设售价 = 0.0
        Else
            ' Non-numeric text makes Parse throw, and this method has no handler, so the exception
            ' reaches the caller before the stored record is touched. The same holds for 库存下限 below.
            growSpxxInsert.预设售价 = Decimal.Parse(strCksj)
        End If
        If String.IsNullOrEmpty(strKcxx) Then
            growSpxxInsert.库存下限 = 0
        Else
            growSpxxInsert.库存下限 = Integer.Parse(strKcxx)
        End If
        growSpxxInsert.商品颜色 = strSpys
        growSpxxInsert.生产厂商 = strSccs
        ' Each save stamps the current time and the logged-in user's VV_ID as operator.
        growSpxxInsert.操作时间 = Now
        growSpxxInsert.操作员 = sUserMod.gVvUserInfo.VV_ID.ToString
        If bHyNotjf Then
            growSpxxInsert.是否不积分 = True
        Else
            growSpxxInsert.是否不积分 = False
        End If
        ' Saved products are always marked in use.
        growSpxxInsert.是否使用 = True
        If Not IsNothing(growSpxx) Then sSpxxMod.sSpxx.DeleteLocalSpxxByCzid(growSpxx("操作ID").ToString)
        Dim iRowCount As Integer = sSpxxMod.sSpxx.InsertLocalSpxxByRow(growSpxxInsert)
        ' Result 1 when the insert reports at least one row, otherwise 0 with a failure message.
        If iRowCount > 0 Then
            rReturn.iReturn = 1
            rReturn.strReturn = ""
        Else
            rReturn.iReturn = 0
            rReturn.strReturn = "很抱歉,保存失败!"
            If IsTesting = False Then MsgBox("很抱歉,保存失败", MsgBoxStyle.OkOnly, "提示")
        End If
        Return rReturn
    End Function
    ''' <summary>
    ''' Looks up one remote product and copies it into the local table. Input longer than 17
    ''' characters is treated as an 操作ID, input of 11 to 17 characters as a barcode. Anything of 10
    ''' characters or fewer queries nothing, so the empty dataset leads to the "not found" result.
    ''' For example, a 13-character barcode takes the 商品条码 branch.
    ''' </summary>
    Public Function bizSpxxGetRemoteSpxxToLocal(ByVal strSptm As String) As rltSpxxDownload
        Dim rReturn As New rltSpxxDownload
        Dim strSpmc As String
        Try
            Dim sGSpxxNow As New dsVwSpxx
            If strSptm.Length > 17 Then
                ' Single quotes are doubled so the value cannot end the SQL string literal.
                sGSpxxNow = sSpxxMod.sGSpxx.GetRemoteSpxx(sGSpxxNow, "操作ID='" & strSptm.Replace("'", "''") & "'", 0)
            ElseIf strSptm.Length > 10 Then
                sGSpxxNow = sSpxxMod.sGSpxx.GetRemoteSpxx(sGSpxxNow, "商品条码='" & strSptm.Replace("'", "''") & "'", 0)
            End If
            If sGSpxxNow.VW_SPXX.Rows.Count > 0 Then
                Dim tSpxxW As VW_SPXXRow = sGSpxxNow.VW_SPXX(0)
                strSpmc = tSpxxW.商品名称
                Dim sSpxxNow As New dsSpxx
                Dim tSpxxL As libSpxx.dsSpxx.商品信息Row = sSpxxMod.sSpxx.GetRemoteVwSpxxRowToLocal(tSpxxW, sSpxxNow)
                If sSpxxMod.sSpxx.InsertLocalSpxxByRow(tSpxxL) > 0 Then
                    rReturn.iReturn = 1
                    ' A null manufacturer is replaced with "未知" on the remote row only so the
                    ' message has something to show.
                    If tSpxxW.Is生产厂商Null Then tSpxxW.生产厂商 = "未知"
                    rReturn.strReturn = "已下载商品:" & vbCrLf & _
                        "条码:" & tSpxxW.商品条码 & vbCrLf & _
                        "名称:" & strSpmc & vbCrLf & _
                        "厂商:" & tSpxxW.生产厂商
                    ' Only a successful insert is charged to the user as a single download.
                    sUserMod.sVVUser.AddSpends_DownSpxxOne(sUserMod.gVvUserInfo.VV_ID.ToString, tSpxxW.商品条码)
                Else
                    rReturn.iReturn = 0
                    rReturn.strReturn = "添加网络商品不成功,是否添加新商品?"
                End If
            Else
                rReturn.iReturn = 0
                rReturn.strReturn = "未发现网络上该商品,是否添加新商品?"
            End If
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            rReturn.iReturn = -1
            rReturn.strReturn = ex.Message
        End Try
        Return rReturn
    End Function

    ''' <summary>
    ''' Bulk download driven by the tree selection. The user confirms, the local schema is brought
    ''' up to date, a filter is built from the tree, and the matching remote rows are counted. When
    ''' the user's gold check returns a message, only part of the set is processed. Rows missing
    ''' locally are turned into insert SQL and executed in batches. Defaults are then applied, the
    ''' user is charged for the new rows, and the category totals in clbIn are refreshed.
    ''' </summary>
    Public Function bizSpxxGetRemoteSpxxToLocalByTreeView(ByVal lblHelp As ToolStripStatusLabel, ByVal tvIn As TreeView, ByVal tspbIn As ToolStripProgressBar, ByVal clbIn As CheckedListBox) As Integer
        lblHelp.Text = "正在准备下载，请耐心等待"
        Try
            If MsgBox("请确定是否联网,下载商品数较多时会较长时间，请耐心等待，继续?", MsgBoxStyle.YesNo, "易达网销售系统") <> MsgBoxResult.Yes Then Return -1
            lblHelp.Text = "正在检查更新本地数据表结构..."
            sSpxxMod.sSpxx.UpdateTableSchema()
            Dim sLsb As New dsSpxx
            Dim tLsb As 商品信息Row = sLsb.商品信息.New商品信息Row
            Dim iNewRows As Integer
            Dim strWhere As String = bizSpxxGetQrySqlByTreeView(tvIn)
            ' An empty filter means nothing usable was chosen in the tree, so the method stops
            ' with -1.
            If strWhere.Length = 0 Then Return -1
            iNewRows = 0
            lblHelp.Text = "正在获取网络信息..."
            Dim iCountAll As Integer = sSpxxMod.sGSpxx.GetRemoteSpxxCount(strWhere)
            If iCountAll < 1 Then Return -1
            Dim irows As Integer = 0
            ' A non-empty message means the user's balance does not cover iCountAll rows; the
            ' limit becomes 30% of the count. For example, 250 rows gives irows = 75, and the loop
            ' stops once the bar value passes 75, after 76 rows.
            Dim strMsg As String = sUserMod.sVVUser.checkUserGolds(sUserMod.gVvUserInfo, iCountAll)
            If strMsg.Length > 0 Then
                lblHelp.Text = strMsg
                Dim dShortGoldsRate As Double = 0.3
                irows = iCountAll * dShortGoldsRate
            End If
            Dim sGSpxx As New dsVwSpxx
            sGSpxx.Merge(sSpxxMod.sGSpxx.GetRemoteSpxx(sGSpxx, strWhere, 0))
            ' The progress bar counts every remote row, including those skipped as already
            ' present.
            tspbIn.Maximum = sGSpxx.VW_SPXX.Count
            tspbIn.Value = 0
            Dim arySql As New Collections.ArrayList
            For Each tSpxxW As VW_SPXXRow In sGSpxx.VW_SPXX.Rows
                lblHelp.Text = "正在下载商品NO." & iNewRows.ToString & ":" & tSpxxW.商品条码 & "," & tSpxxW.商品名称
                ' Rows whose 操作ID already exists locally are skipped; iNewRows counts only newly
                ' inserted rows.
                If sSpxxMod.sSpxx.IsExistLocalSpxxFindByCzid(sLsb, tSpxxW.操作ID) = False Then
                    tLsb = sSpxxMod.sSpxx.GetRemoteVwSpxxRowToLocal(tSpxxW, sLsb)
                    arySql.Add(sSpxxMod.sSpxx.GetInsertSpxxSql(tLsb))
                    iNewRows += 1
                    ' The batch is executed when iNewRows is 1, 101, 201 and so on. The first new
                    ' row goes alone, then batches of 100 follow.
                    If iNewRows Mod 100 = 1 Then
                        sSpxxMod.sSpxx.ExecuteSqls(arySql)
                        arySql.Clear()
                    End If
                End If
                tspbIn.Value += 1
                ' Refreshing the owner strip on each row repaints the label and bar while the loop
                ' runs on the UI thread.
                tspbIn.Owner.Refresh()
                If irows > 0 Then If tspbIn.Value > irows Then Exit For
            Next
            ' Sends the last partial batch, the rows left over after the final multiple-of-100
            ' flush.
            If arySql.Count > 0 Then
                sSpxxMod.sSpxx.ExecuteSqls(arySql)
                arySql.Clear()
            End If
            sSpxxMod.sSpxx.ExecuteSqls(arySql)

            ' Run after all inserts so the downloaded rows also get the local default values.
            sSpxxMod.sSpxx.UpdateSpxxDefault()
            If iNewRows > 0 Then
                ' The user is charged only for rows actually inserted, not for the remote total.
                sUserMod.sVVUser.AddSpends_DownSpxxAny(sUserMod.gVvUserInfo.VV_ID.ToString, iNewRows)
                lblHelp.Text = "获取本地商品分类合计"
                bizSpxxGetLocalSplbSumToCheckListBox(clbIn)
                lblHelp.Text = "完成下载"
                MsgBox("已完成数据下载！商品品种增加" & iNewRows.ToString & "条", MsgBoxStyle.OkOnly, "易达网销售系统")
            Else
                lblHelp.Text = "完成下载"
                MsgBox("已完成数据下载！商品品种没有增加", MsgBoxStyle.OkOnly, "易达网销售系统")
            End If
            tspbIn.Value = 0
            lblHelp.Text = "完成下载"
            Return 1
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Searches local products by short code (substring), name (substring, compared against the
    ''' encrypted search text, since names are matched in encrypted form) and exact barcode. With no
    ''' local match, input longer than 10 characters is looked up remotely as a barcode and
    ''' downloaded. When nothing is downloaded, only input of exactly 13 characters leads to the
    ''' offer to create a new product.
    ''' </summary>
    Public Function bizSpxxGetSpxxFilterByKeyword(ByVal strSearch As String, ByRef dsSpxxIn As libSpxx.dsSpxx) As rltSpxxBdjg
        Dim rReturn As New rltSpxxBdjg
        Dim strWhere As String
        Dim strSpmc As String
        Try
            If String.IsNullOrEmpty(strSearch) Then rReturn.iReturn = 0 : Return rReturn
            ' The placeholder text of the search box counts as an empty search and returns 0.
            If strSearch = "输入条码|名称" Then strSearch = "" : rReturn.iReturn = 0 : Return rReturn
            strSearch = strSearch.Trim
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            rReturn.iReturn = -1
            rReturn.bShowAddSpxx = False
            rReturn.bDownloaded = False
            Return rReturn
        End Try
        Try
            strWhere = " (商品简码 like '%" & strSearch.Replace("'", "''") & "%') "
            strWhere &= " or (商品名称 like '%" & sEncry.EncryptString(strSearch).Replace("'", "''") & "%') "
            strWhere &= " or (商品条码 = '" & strSearch.Replace("'", "''") & "') "
            ' The caller's dataset is cleared and then replaced by the query result, which is why
            ' it is passed ByRef.
            dsSpxxIn.Clear()
            dsSpxxIn = sSpxxMod.sSpxx.GetQryLocalSpxx(dsSpxxIn, strWhere)
            ' A local hit returns 1 at once; no remote lookup is made.
            If sSpxxMod.sSpxx.IsNotRowNull(dsSpxxIn) Then rReturn.iReturn = 1 : rReturn.bShowAddSpxx = False : rReturn.bDownloaded = False : Return rReturn
            Dim bHaveDownloaded As Boolean = False
            Dim strMsg As String
            If strSearch.Length > 10 Then
                Dim sGSpxxNow As New dsVwSpxx
                sGSpxxNow = sSpxxMod.sGSpxx.GetRemoteSpxx(sGSpxxNow, "商品条码='" & strSearch.Trim.Replace("'", "''") & "'", 0)
                If sGSpxxNow.VW_SPXX.Rows.Count > 0 Then
                    Dim tSpxxW As VW_SPXXRow = sGSpxxNow.VW_SPXX(0)
                    strSpmc = tSpxxW.商品名称
                    Dim sSpxxNow As New dsSpxx
                    Dim tSpxxL As libSpxx.dsSpxx.商品信息Row = sSpxxMod.sSpxx.GetRemoteVwSpxxRowToLocal(tSpxxW, sSpxxNow)
                    If sSpxxMod.sSpxx.InsertLocalSpxxByRow(tSpxxL) > 0 Then
                        strMsg = "已下载商品:" & vbCrLf & _
                            "条码:" & tSpxxW.商品条码 & vbCrLf & _
                            "名称:" & strSpmc & vbCrLf
                        bHaveDownloaded = True
                        sUserMod.sVVUser.AddSpends_DownSpxxOne(sUserMod.gVvUserInfo.VV_ID.ToString, tSpxxW.商品条码)
                        ' The same filter is run again so the newly inserted product appears in
                        ' the caller's dataset.
                        dsSpxxIn = sSpxxMod.sSpxx.GetQryLocalSpxx(dsSpxxIn, strWhere)
                        If IsTesting = False Then MsgBox(strMsg, MsgBoxStyle.OkOnly, "易达网销售系统")
                        rReturn.iReturn = 1
                        rReturn.strReturn = strMsg
                        rReturn.bDownloaded = True
                        rReturn.bShowAddSpxx = False
                    Else
                        strMsg = "添加网络商品不成功,是否添加新商品?"
                        bHaveDownloaded = False
                    End If
                Else
                    strMsg = "未发现网络上该商品,是否添加新商品?"
                    bHaveDownloaded = False
                End If
            Else
                strMsg = "是否添加新商品?"
                bHaveDownloaded = False
            End If
            ' For input of 11, 12 or more than 13 characters that finds nothing, no prompt is
            ' shown and the result fields keep whatever they held before. In test mode iMsg stays
            ' No, so bShowAddSpxx is False.
            If bHaveDownloaded = False And strSearch.Length = 13 Then
                Dim iMsg As MsgBoxResult = MsgBoxResult.No
                If IsTesting = False Then iMsg = MsgBox(strMsg, MsgBoxStyle.YesNo, "易达网销售系统")
                If iMsg = MsgBoxResult.Yes Then rReturn.bShowAddSpxx = True Else rReturn.bShowAddSpxx = False
                rReturn.iReturn = 0
                rReturn.bDownloaded = False
            End If
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            rReturn.iReturn = -1
            rReturn.strReturn = ex.Message
            rReturn.bShowAddSpxx = False
            rReturn.bDownloaded = False
        End Try
        Return rReturn
    End Function
    ''' <summary>
    ''' Deletes the selected grid rows from the local database and from dsSpxxIn, and returns how
    ''' many were deleted, 0 when stopped or nothing was selected, or -1 on error. With one row
    ''' selected the user is asked once. With several, Yes asks for each row, No deletes them all
    ''' without further questions, and Cancel does nothing. In test mode every prompt keeps its Yes
    ''' default, so all selected rows are deleted.
    ''' </summary>
    Public Function bizSpxxDeleteSpxxRows(ByVal dgSpxxIn As DataGridView, ByRef dsSpxxIn As dsSpxx) As Integer
        Dim icount As Integer = 0
        Try
            Dim iSpxxCountIn As Integer = dgSpxxIn.SelectedRows.Count
            Dim iMsg As MsgBoxResult = MsgBoxResult.Yes
            Dim iMsgAll As MsgBoxResult = MsgBoxResult.Yes
            If iSpxxCountIn = 1 Then
                iMsgAll = MsgBoxResult.Yes
            ElseIf iSpxxCountIn > 1 Then
                If IsTesting = False Then iMsgAll = MsgBox("已选中" + iSpxxCountIn.ToString + "条商品，是否逐条确认删除?", MsgBoxStyle.YesNoCancel, "易达网销售系统")
                If iMsgAll = MsgBoxResult.Cancel Then bizSpxxDeleteSpxxRows = 0 : Exit Try
            Else
                bizSpxxDeleteSpxxRows = 0 : Exit Try
            End If
            For Each orw As DataGridViewRow In dgSpxxIn.SelectedRows
                ' Each grid row is bound to a DataRowView, and its underlying row is the typed
                ' 商品信息 row whose 操作ID keys the database delete.
                Dim tSpxxIn As dsSpxx.商品信息Row = CType(orw.DataBoundItem, DataRowView).Row
                If iMsgAll = MsgBoxResult.Yes Then
                    Dim sSpxxInfo As String = "条码:" & tSpxxIn.商品条码 & ";品名:" & tSpxxIn.商品名称
                    If IsTesting = False Then iMsg = MsgBox("确定是否删除商品:" & vbCrLf & sSpxxInfo & "?", MsgBoxStyle.YesNoCancel, "易达网销售系统")
                    If iMsg = MsgBoxResult.Yes Then
                        sSpxxMod.sSpxx.DeleteLocalSpxxByCzid(tSpxxIn.操作ID)
                        ' The row is removed from the table as well, so the bound grid drops it at
                        ' once.
                        dsSpxxIn.商品信息.Rows.Remove(tSpxxIn)
                        icount += 1
                    ElseIf iMsg = MsgBoxResult.Cancel Then
                        bizSpxxDeleteSpxxRows = 0 : Exit Try
                    Else
                        ' A No on any single row stops the loop as Cancel does; rows already
                        ' deleted stay deleted, and the method returns 0.
                        bizSpxxDeleteSpxxRows = 0 : Exit Try
                    End If
                Else
                    sSpxxMod.sSpxx.DeleteLocalSpxxByCzid(tSpxxIn.操作ID)
                    dsSpxxIn.商品信息.Rows.Remove(tSpxxIn)
                    icount += 1
                End If
            Next
            ' Commits the removals in the dataset so they are not left pending as changes.
            dsSpxxIn.AcceptChanges()
            bizSpxxDeleteSpxxRows = icount
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            bizSpxxDeleteSpxxRows = -1
        End Try
    End Function
End Class
