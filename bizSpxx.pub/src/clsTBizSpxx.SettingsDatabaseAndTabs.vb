' Covers three areas of one business class: POS settings, database maintenance, and hosting child
' forms in tabs. The settings methods pass each control, with its effect range, to a matching
' bizCfg helper and add up the helper results. The database methods work through sSpxxMod.sSpxx
' and sSpxxMod.sCsb and share state through the global parameter memo keys DBDATETIME,
' DbBackupPath, bAutoBak, iBakPeriod, iDelDays and sBackupTime. bizDbDataCheckData and
' bizDbDataDealData use the same three row filters: the first only reports problems and the second
' repairs them. bizDbDataInitDb resolves the backup folder and copies the database file before
' reinitialising. The tab methods key each tab by the form's caption, and
' bizMainFormReplaceChildForm falls back to bizMainFormAddChildForm when the control has no tabs.
Imports System.Windows.Forms
Imports libSpxx
Imports libSpxx.pub
Imports libUser
Imports libUser.pub
Imports PCLASS_B001.pub

Partial Public Class clsTBizSpxx

#Region "配置业务"

    ''' <summary>
    ''' Reads eight settings into their controls and returns the sum of the helper results; there is
    ''' no Try block, so a helper exception reaches the caller. The effect range given for each
    ''' control must stay the same as in bizCfgSaveLocalPosConfig, so that a value is read from the
    ''' range it was written to.
    ''' </summary>
    Public Function bizCfgLoadLocalPosConfig(ByVal ckbDownSpxx As CheckBox, ByVal cbkOpenBox As CheckBox, _
                ByVal cbkShowLED As CheckBox, ByVal cbxPrint As ComboBox, _
               ByVal cbxScreen As ComboBox, ByVal cbxPrintType As ComboBox, _
               ByVal txtPosPrnTitle As TextBox, _
               ByVal txtPosPrnTail As TextBox) As Integer

        ' An Integer local starts at 0 in VB, so the sum starts from zero even without an
        ' initializer.
        Dim iTemp As Integer

        iTemp = iTemp + bizCfgGetConfigValueByCheckBox(ckbDownSpxx, clsTCsb.EffectRange.Local)
        iTemp = iTemp + bizCfgGetConfigValueByCheckBox(cbkOpenBox, clsTCsb.EffectRange.Common)
        iTemp = iTemp + bizCfgGetConfigValueByCheckBox(cbkShowLED, clsTCsb.EffectRange.Common)

        iTemp = iTemp + bizCfgGetConfigValueByComboBox(cbxPrint, clsTCsb.EffectRange.Common)
        iTemp = iTemp + bizCfgGetConfigValueByComboBox(cbxScreen, clsTCsb.EffectRange.Common)
        iTemp = iTemp + bizCfgGetConfigValueByComboBox(cbxPrintType, clsTCsb.EffectRange.Soft)

        iTemp = iTemp + bizCfgGetConfigValueByTextBox(txtPosPrnTitle, clsTCsb.EffectRange.Local)
        iTemp = iTemp + bizCfgGetConfigValueByTextBox(txtPosPrnTail, clsTCsb.EffectRange.Local)

        Return iTemp
    End Function

    ''' <summary>
    ''' Writes the same eight controls with the same effect ranges as bizCfgLoadLocalPosConfig and
    ''' returns the summed helper results. If any helper throws, the error is traced and -1 is
    ''' returned, but writes from earlier helpers stay in place.
    ''' </summary>
    Public Function bizCfgSaveLocalPosConfig(ByVal ckbDownSpxx As CheckBox, ByVal cbkOpenBox As CheckBox, _
                ByVal cbkShowLED As CheckBox, ByVal cbxPrint As ComboBox, _
               ByVal cbxScreen As ComboBox, ByVal cbxPrintType As ComboBox, _
               ByVal txtPosPrnTitle As TextBox, _
               ByVal txtPosPrnTail As TextBox) As Integer

        Dim iTemp As Integer = 0

        Try

            iTemp = iTemp + bizCfgSetConfigValueByCheckBox(ckbDownSpxx, clsTCsb.EffectRange.Local)
            iTemp = iTemp + bizCfgSetConfigValueByCheckBox(cbkOpenBox, clsTCsb.EffectRange.Common)
            iTemp = iTemp + bizCfgSetConfigValueByCheckBox(cbkShowLED, clsTCsb.EffectRange.Common)

            iTemp = iTemp + bizCfgSetConfigValueByComboBox(cbxPrint, clsTCsb.EffectRange.Common)
            iTemp = iTemp + bizCfgSetConfigValueByComboBox(cbxScreen, clsTCsb.EffectRange.Common)
            iTemp = iTemp + bizCfgSetConfigValueByComboBox(cbxPrintType, clsTCsb.EffectRange.Soft)

            iTemp = iTemp + bizCfgSetConfigValueByTextBox(txtPosPrnTitle, clsTCsb.EffectRange.Local)
            iTemp = iTemp + bizCfgSetConfigValueByTextBox(txtPosPrnTail, clsTCsb.EffectRange.Local)

            ' The confirmation box is skipped when IsTesting is set, so automated runs are not
            ' blocked by a modal dialog.
            If IsTesting = False Then
                MsgBox("保存成功", MsgBoxStyle.OkOnly, "微利网销售系统")
            End If

        Catch ex As Exception
            clsTTrace.TraceError(ex)
            Return -1
        End Try

        Return iTemp
    End Function

#End Region

#Region "数据库业务"

#Region "数据库管理函数"

#Region "一部"

    ''' <summary>
    ''' Upgrades the schema when the stored DBDATETIME stamp sorts before sDefDbDateTime, then
    ''' checks for missing views and tables whether or not an upgrade ran. Each kind of gap
    ''' subtracts 1, so the result is 0, -1 or -2.
    ''' </summary>
    Public Function bizDbDataCreateDb() As Integer

        clsTTrace.TraceInformation("检查数据库表结构,如果比较旧,则升级数据库表")
        Dim iTemp As Integer = 0

        Dim sDbDateTime As String
        Dim sDefDbDateTime As String = "20120606"

        sDbDateTime = sSpxxMod.sCsb.GetGlobalParaMemo("DBDATETIME")

        '因为版本号是数字,所以文本比较更加合适,发现小于指定版本号就升级
        If sDbDateTime < sDefDbDateTime Then
            ' Upgrade order: indexes are dropped before tables, columns, data and views change,
            ' then rebuilt after the views, and CSB defaults are refreshed last. Example of the
            ' string test: "20111231" < "20120606", because the fifth character '1' sorts before
            ' '2'.
            sSpxxMod.sSpxx.DropTableIndex()
            sSpxxMod.sSpxx.CheckTableAndColumnsByDefine()
            sSpxxMod.sSpxx.InitTableData()
            sSpxxMod.sSpxx.CreateOrAlterView()
            sSpxxMod.sSpxx.CreateTableIndex()
            sSpxxMod.sCsb.UpdateCsbDefaultValue()
        End If

        If sSpxxMod.sSpxx.CheckViewMissingByDefine > 0 Then
            iTemp = iTemp - 1
        End If

        If sSpxxMod.sSpxx.CheckTableMissingByDefine > 0 Then
            iTemp = iTemp - 1
        End If

        ' The stamp is written only when both checks find nothing missing, so an incomplete
        ' upgrade runs again on the next call.
        If iTemp = 0 Then
            sSpxxMod.sCsb.InsertGlobalParaMemo("DBDATETIME", sDefDbDateTime)
        End If

        Return iTemp
    End Function

    ''' <summary>
    ''' Returns 1 when no view or table is missing, 0 when any is missing, and -1 if a check throws.
    ''' The checks are joined with Or, not OrElse, so both always run.
    ''' </summary>
    Public Function bizDbDataCheckDbIsRight() As Integer

        Dim iTemp As Integer = 0

        Try

            If sSpxxMod.sSpxx.CheckViewMissingByDefine > 0 Or _
               sSpxxMod.sSpxx.CheckTableMissingByDefine > 0 Then

                '缺失
                iTemp = 0
            Else
                iTemp = 1
            End If

        Catch ex As Exception
            iTemp = -1
        End Try

        Return iTemp

    End Function

#End Region

#Region "二部"

    ''' <summary>
    ''' Builds a report of data problems without changing anything. Each message is added with
    ''' Insert(0), so the finished text lists the later findings first. bWarning is set only by the
    ''' three row-filter checks, never by the category-name checks.
    ''' </summary>
    Public Function bizDbDataCheckData() As clsTResult.rltDbDataDeal

        Dim sDbStatus As clsTResult.rltDbDataDeal

        Dim dsTemp As New dsSpxx
        Dim sWhere As String
        Dim drpSplb As New System.Collections.Hashtable

        Dim bWarning As Boolean

        Try

            '商品销售普通查询
            sWhere = "所属类别>'00' and 所属类别<'99'"
            ' Only whether any row comes back matters, so the query is capped at 10 rows. dsTemp
            ' is passed in and returned so that the same dataset is reused by each check.
            dsTemp = sSpxxMod.sSpxx.GetLocalSpxxTopN(dsTemp, sWhere, 10)
            sDbStatus.strReturn = ""

            '检查商品分类
            If sSpxxMod.sSpxx.IsNotRowNull(dsTemp) Then
                sDbStatus.strReturn = sDbStatus.strReturn.Insert(0, "部分商品的商品类别不正确，请清理数据" & vbCrLf)
                bWarning = True
            End If

            '检查分类的必备项目
            drpSplb = sSpxxMod.sCsb.GetCsbParaNameList("商品类别", drpSplb)
            ' All three DbType branches run the same test, and any other DbType skips it. A
            ' missing required category does not set bWarning, so the "nothing to clean" line can
            ' appear next to this message.
            If Me.DbType = EnumDbType.Pos Then

                If drpSplb.ContainsValue("零称类") = False Then
                    sDbStatus.strReturn = sDbStatus.strReturn.Insert(0, "商品类别中没有'零称类'，需要数据处理" & vbCrLf)
                End If
            ElseIf Me.DbType = EnumDbType.Csb Then
                If drpSplb.ContainsValue("零称类") = False Then
                    sDbStatus.strReturn = sDbStatus.strReturn.Insert(0, "商品类别中没有'零称类'，需要数据处理" & vbCrLf)
                End If
            ElseIf Me.DbType = EnumDbType.Center Then
                If drpSplb.ContainsValue("零称类") = False Then
                    sDbStatus.strReturn = sDbStatus.strReturn.Insert(0, "商品类别中没有'零称类'，需要数据处理" & vbCrLf)
                End If
            End If

            '检查商品操作ID长度
            sWhere = "len(操作ID)<18"
            dsTemp = sSpxxMod.sSpxx.GetLocalSpxxTopN(dsTemp, sWhere, 1)
            If sSpxxMod.sSpxx.IsNotRowNull(dsTemp) Then
                sDbStatus.strReturn = sDbStatus.strReturn.Insert(0, "部分商品的ID长度不规范，请清理数据" & vbCrLf)
                bWarning = True
            End If

            '检查用户信息
            sWhere = "(CO_ID is null) or (VV_ID is null)"
            dsTemp = sSpxxMod.sSpxx.GetLocalSpxxTopN(dsTemp, sWhere, 1)
            If sSpxxMod.sSpxx.IsNotRowNull(dsTemp) Then
                sDbStatus.strReturn = sDbStatus.strReturn.Insert(0, "部分商品的用户信息为空，请清理数据" & vbCrLf)
                bWarning = True
            End If

            '如果没有问题商品，报告一下商品类别信息
            Dim dsSplbCount As New DataSet
            ' The first column of each count row is a category value. It is looked up among the
            ' hashtable's values, not its keys, and each value with no match adds its own message.
            dsSplbCount = sSpxxMod.sSpxx.GetLocalSpxxSplbCount(dsSplbCount)
            If sSpxxMod.sSpxx.IsNotRowNull(dsSplbCount) Then
                Dim drpRow As DataRow
                For Each drpRow In dsSplbCount.Tables(0).Rows
                    If drpSplb.ContainsValue(drpRow.Item(0)) = False Then
                        sDbStatus.strReturn = sDbStatus.strReturn.Insert(0, "商品类别中没有'" & drpRow.Item(0) & "'，需要用户手动处理，请在代码管理中添加该商品类别" & vbCrLf)
                    End If
                Next
            End If

            '默认返回
            If bWarning = False Then
                ' Added last with Insert(0), so when no row check fired, this line is the first
                ' line of the report.
                sDbStatus.strReturn = sDbStatus.strReturn.Insert(0, "未发现需要清理的数据" & vbCrLf)
            End If

            sDbStatus.iReturn = 1

        Catch err As Exception
            clsTTrace.TraceError(err)
            ' On failure, iReturn becomes -1 and strReturn is replaced by the exception message,
            ' which drops any report built so far.
            If Me.IsTesting = False Then
                MsgBox("很抱歉,出错了:" & err.Message)
            End If
            sDbStatus.iReturn = -1
            sDbStatus.strReturn = err.Message
        End Try

        Return sDbStatus
    End Function

    ''' <summary>
    ''' Repair counterpart of bizDbDataCheckData, run in this order: category values, the required
    ''' category by DbType, ID length, user fields, then missing category names, and finally
    ''' DoEncryptLocalSpxxSpmc. iReturn is set to 1 only at the end of the inner Try. A failure
    ''' there, or in the outer block, sets -1 and replaces the report with the exception message.
    ''' </summary>
    Public Function bizDbDataDealData() As clsTResult.rltDbDataDeal

        Dim sDbStatus As clsTResult.rltDbDataDeal
        sDbStatus.strReturn = ""

        Dim dsTemp As New dsSpxx
        Dim sWhere As String

        Try

            '----------商品信息表--------------
            '(1)商品类别
            '清理类别不规范商品:以前的类别是01-98，现在测试版本是12个大的系列
            '清理之后,反应到用户管理的商品中,修改了大量商品的类别,客户可能需要专门的处理.
            '也有可能碰到更多的类别错位,因为12个类别有可能表达不清楚
            '计划以后改为10个类别,就属于大型项目了,可能永远都是12
            sWhere = "所属类别>'00' and 所属类别<'99'"
            ' The 500-row query only decides whether a repair is needed. UpdateSpxxSplbNull does
            ' not receive dsTemp, and its return value is reported as the count of cleaned rows.
            dsTemp = sSpxxMod.sSpxx.GetLocalSpxxTopN(dsTemp, sWhere, 500)
            If sSpxxMod.sSpxx.IsNotRowNull(dsTemp) Then
                sDbStatus.strReturn = sDbStatus.strReturn.Insert(0, "开始清理商品类型不正确数据" & vbCrLf)

                Dim iTemp As Integer
                iTemp = sSpxxMod.sSpxx.UpdateSpxxSplbNull()

                sDbStatus.strReturn = sDbStatus.strReturn.Insert(0, "完成数据清理条数:" & iTemp.ToString & vbCrLf)
            End If

            '检查类别的必备项目
            Dim drpSplb As New System.Collections.Hashtable
            drpSplb = sSpxxMod.sCsb.GetCsbParaNameList("商品类别", drpSplb)
            ' Pos and Csb databases get the required category under the fixed code "9901". The
            ' Center branch makes no change here, although bizDbDataCheckData reports the same gap
            ' for Center.
            If Me.DbType = EnumDbType.Pos Then
                If drpSplb.ContainsValue("零称类") = False Then
                    sSpxxMod.sCsb.InsertCsbSpLb("9901", "零称类")
                    sDbStatus.strReturn = sDbStatus.strReturn.Insert(0, "商品类别中已添加'零称类'" & vbCrLf)
                End If
            ElseIf Me.DbType = EnumDbType.Csb Then
                If drpSplb.ContainsValue("零称类") = False Then
                    sSpxxMod.sCsb.InsertCsbSpLb("9901", "零称类")
                    sDbStatus.strReturn = sDbStatus.strReturn.Insert(0, "商品类别中已添加'零称类'" & vbCrLf)
                End If
            ElseIf Me.DbType = EnumDbType.Center Then

            End If

            '(2)商品长度不规范的商品
            '如果前程信息是虚假的 (前程ID中带有简首字母的)
            sWhere = "len(操作ID)<18"
            ' Same length filter as in the check. The single-row query only triggers
            ' UpdateSpxxSpCzidLength, whose count goes into the report.
            dsTemp = sSpxxMod.sSpxx.GetLocalSpxxTopN(dsTemp, sWhere, 1)
            If sSpxxMod.sSpxx.IsNotRowNull(dsTemp) Then
                sDbStatus.strReturn = sDbStatus.strReturn.Insert(0, "开始清理商品ID长度不规范数据" & vbCrLf)

                Dim iTemp As Integer
                iTemp = sSpxxMod.sSpxx.UpdateSpxxSpCzidLength()

                sDbStatus.strReturn = sDbStatus.strReturn.Insert(0, "完成数据清理条数:" & iTemp.ToString & vbCrLf)
            End If

            '(3)如果没有前程信息
            sWhere = "(CO_ID is null) or (VV_ID is null)"
            ' Rows with a null CO_ID or VV_ID trigger UpdateSpxxUserCoIDAndVVId, and its count
            ' goes into the report.
            dsTemp = sSpxxMod.sSpxx.GetLocalSpxxTopN(dsTemp, sWhere, 1)
            If sSpxxMod.sSpxx.IsNotRowNull(dsTemp) Then
                sDbStatus.strReturn = sDbStatus.strReturn.Insert(0, "开始清理商品信息中用户信息为空的数据" & vbCrLf)

                Dim iTemp As Integer
                iTemp = sSpxxMod.sSpxx.UpdateSpxxUserCoIDAndVVId()

                sDbStatus.strReturn = sDbStatus.strReturn.Insert(0, "完成数据清理条数:" & iTemp.ToString & vbCrLf)

            End If

            '如果没有问题商品，报告一下商品类别信息
            Dim dsSplbCount As New DataSet
            Try
                dsSplbCount = sSpxxMod.sSpxx.GetLocalSpxxSplbCount(dsSplbCount)
                If sSpxxMod.sSpxx.IsNotRowNull(dsSplbCount) Then
                    Dim drpRow As DataRow
                    For Each drpRow In dsSplbCount.Tables(0).Rows
                        If drpSplb.ContainsValue(drpRow.Item(0)) = False Then
                            ' A category value found in the data but absent from the list is
                            ' inserted under a new ID from sComm.GetCZID("CSM"), unlike the fixed
                            ' code used for the required category.
                            sSpxxMod.sCsb.InsertCsbSpLb(sComm.GetCZID("CSM"), CStr(drpRow.Item(0)))
                            sDbStatus.strReturn = sDbStatus.strReturn.Insert(0, "商品类别中已添加分类'" & drpRow.Item(0) & "'" & vbCrLf)
                        End If
                    Next
                End If

                sDbStatus.strReturn = sDbStatus.strReturn.Insert(0, "正在更新商品信息表商品名称..." & vbCrLf)
                ' Runs on every call that gets this far, whether or not any earlier step found
                ' something to fix.
                sSpxxMod.sSpxx.DoEncryptLocalSpxxSpmc()
                sDbStatus.strReturn = sDbStatus.strReturn.Insert(0, "完成商品信息表更新" & vbCrLf)

                sDbStatus.iReturn = 1

            Catch ex As Exception
                clsTTrace.TraceError(ex)
                sDbStatus.iReturn = -1
                sDbStatus.strReturn = ex.Message
            End Try

        Catch err As Exception
            clsTTrace.TraceError(err)
            sDbStatus.iReturn = -1
            sDbStatus.strReturn = err.Message
        End Try

        Return sDbStatus
    End Function

    ''' <summary>
    ''' An empty path returns 0 and saves nothing. Only Client and Server app types persist the four
    ''' values; the Boolean and Decimal arguments become strings through implicit conversion, so
    ''' True is stored as "True".
    ''' </summary>
    Public Function bizDbDataBackup(ByVal strBackupPath As String, ByVal bAuto As Boolean, ByVal iBakPeriod As Decimal, ByVal iDelDays As Decimal) As Integer
        If strBackupPath.Length = 0 Then
            Return 0
        End If

        Dim strBak As String = ""
        Dim strAuto As String = ""
        Dim strTimeBak As String = ""
        Dim strDelDays As String = ""

        Try
            If Me.AppType = EnumAppType.Client Or Me.AppType = EnumAppType.Server Then
                sSpxxMod.sCsb.InsertGlobalParaMemo("DbBackupPath", strBackupPath)
                strAuto = bAuto

                sSpxxMod.sCsb.InsertGlobalParaMemo("bAutoBak", strAuto)
                strTimeBak = iBakPeriod
                strDelDays = iDelDays
                sSpxxMod.sCsb.InsertGlobalParaMemo("iBakPeriod", strTimeBak)
                sSpxxMod.sCsb.InsertGlobalParaMemo("iDelDays", strDelDays)
            End If

            '测试用于调试
            If sSpxxMod.sCsb.GetGlobalParaMemo("bAutoBak") = CStr(bAuto) Then
                Return 1
            Else
                Return 0
            End If

        Catch err As Exception
            clsTTrace.TraceError(err)
            Return -1

        End Try
    End Function

    ''' <summary>
    ''' Returns the stored DbBackupPath if there is one. Otherwise it derives a path from the local
    ''' app path, creates that folder if needed and stores it. A stored path is returned without
    ''' checking that it exists.
    ''' </summary>
    Public Function bizDbDataInitDbBackupPath() As String
        Dim strPath As String
        Dim strDefPath As String

        Try
            strDefPath = sSpxxMod.sCsb.GetGlobalParaMemo("DbBackupPath")

            If String.IsNullOrEmpty(strDefPath) Then
                ' Replace is case-sensitive. Example: "D:\app\diska" becomes "D:\app\backup",
                ' while "D:\app" contains no "backup" and gets "\backup" appended, giving
                ' "D:\app\backup".
                strDefPath = Me.AppInfo.strLocalAppPath.Replace("diska", "backup")
                strDefPath = strDefPath.Replace("diskb", "backup")
                If strDefPath.Contains("backup") = False Then
                    strDefPath &= "\backup"
                End If
                If System.IO.Directory.Exists(strDefPath) = False Then
                    System.IO.Directory.CreateDirectory(strDefPath)
                End If

                sSpxxMod.sCsb.InsertGlobalParaMemo("DbBackupPath", strDefPath)
            End If

            strPath = strDefPath
        Catch ex As Exception
            ' Any failure, including directory creation, is traced and yields an empty string
            ' instead of an exception.
            clsTTrace.TraceError(ex)
            strPath = ""
        End Try

        Return strPath
    End Function

    '理论上没有问题
    '1.没见过客户要求初始化数据库，设置数据库的场合
    '2.初始化的数据库有可能是现在正在使用的数据库，但是也有可能是以前的数据库
    Public Function bizDbDataInitDb(ByVal iGrade As Integer) As Integer
        Try
            Dim strPathBackup As String
            Dim strPathFile As String

            ' The backup folder is resolved first; an empty result returns -1 before the database
            ' file is touched.
            strPathBackup = bizDbDataInitDbBackupPath()
            If String.IsNullOrEmpty(strPathBackup) Then Return -1

            ' The name is "ydsale", then a 12-digit stamp from two-digit year down to seconds,
            ' then "_preinit.dat". File.Copy is called without overwrite, so a second call within
            ' the same second throws and ends in -1.
            Dim strBackupFileName As String = "ydsale" & DateTime.Now.ToString("yyMMddHHmmss") & "_preinit"
            strPathFile = strPathBackup & "\" & strBackupFileName & ".dat"
            ' AppInfo.strDbServer is used here as a file path. The copy is made before
            ' InitDatabase so the prior database survives the reset.
            System.IO.File.Copy(Me.AppInfo.strDbServer, strPathFile)

            '保存到用户信息表中,用于备份判断
            sSpxxMod.sCsb.InsertGlobalParaMemo("sBackupTime", Now.ToString)

            '主要是将Mdb复原成原始的Mdb
            Dim iTmp As Integer
            ' A positive result from InitDatabase gives 1; zero or a negative result gives 0.
            iTmp = sSpxxMod.sSpxx.InitDatabase(iGrade)

            If iTmp > 0 Then
                Return (1)
            Else
                Return 0
            End If

        Catch err As Exception
            clsTTrace.TraceError(err)
            Return -1

        End Try

    End Function

    Public Function bizDbDataReRepairDb() As Integer
        Try
            ' Each table is created or altered in turn, with UpdateTableSchema last. An exception
            ' stops the remaining steps, leaves earlier ones applied, and returns -1.
            sSpxxMod.sSpxx.CreateOrAlterTablePdxx()     '增加图片信息，针对50个部分，修改数据库时更新
            sSpxxMod.sSpxx.CreateOrAlterTableHyxx()     '增加P、C级会员制度，在47-48的地方
            sSpxxMod.sSpxx.CreateOrAlterTableHyJf()  '增加积分表
            sSpxxMod.sSpxx.CreateOrAlterTableCnCity()

            sSpxxMod.sSpxx.CreateOrAlterTableDictBusi()
            sSpxxMod.sSpxx.CreateOrAlterTableDictSplb()
            sSpxxMod.sSpxx.CreateOrAlterTableSupplier()

            sSpxxMod.sSpxx.CreateOrAlterTableVVInfo()
            sSpxxMod.sSpxx.CreateOrAlterTableVVRight()
            sSpxxMod.sSpxx.CreateOrAlterTableDbSql()
            sSpxxMod.sSpxx.CreateOrAlterTableSpcg()

            '编码升级
            sSpxxMod.sSpxx.UpdateTableSchema()

            Return 1
        Catch err As Exception
            clsTTrace.TraceError(err)
            Return -1
        End Try
    End Function


#End Region

#End Region

#End Region

#Region "联系菜单业务"


#End Region

#Region "联系信息主窗体业务"


    '检查是否有已经打开的消息接收窗体，如果有则不替换窗口

    '出错原因矛盾的问题在于:
    '   一个新的窗体,没有设置owner
    '   被加入到一个tab中,导致owner自动的设置上
    '   但是又设置了Owner
    '   发生类冲突

    '解决办法：
    '   Control加入的时候不设置owner属性
    Public Function bizMainFormAddChildForm(ByVal tcMainForm As TabControl, ByVal frmIn As Object) As Integer

        Try

            '检查是否已经打开窗体,如果已打开了,就切换过窗体
            If tcMainForm.TabPages.IndexOfKey(frmIn.text) >= 0 Then

                tcMainForm.SelectTab(frmIn.text)

                Dim existTabPage As TabPage
                existTabPage = tcMainForm.TabPages.Item(frmIn.text)

                If existTabPage.HasChildren Then
                    existTabPage.Controls(0).Show()
                End If

                ' frmIn is ByVal, so this clears only the local parameter; the caller's reference
                ' to the unused form is not changed.
                frmIn = Nothing
                System.GC.Collect()

            Else   '否则新打开

                Dim newTabPage As New TabPage
                newTabPage.Text = frmIn.text
                newTabPage.Name = frmIn.text

                '发生与Owner之间的冲突
                tcMainForm.TabPages.Add(newTabPage)

                '还要使得新窗体
                frmIn.TopLevel = False
                frmIn.Parent = newTabPage
                frmIn.FormBorderStyle = Windows.Forms.FormBorderStyle.None
                frmIn.Dock = DockStyle.Fill

                tcMainForm.SelectedTab = newTabPage

                frmIn.Show()

            End If
            Return 1

        Catch err As Exception
            ' Any exception returns -1 without being traced.
            Return -1
        End Try

    End Function

    Public Function bizMainFormReplaceChildForm(ByVal tcMainForm As TabControl, ByVal iTabIndex As Integer, ByVal frmNew As Object) As Integer

        Try
            ' With no tabs there is nothing to replace, so the call is handed to
            ' bizMainFormAddChildForm.
            If tcMainForm.TabCount > 0 Then

                ' TabPages.Item throws ArgumentOutOfRangeException for an index outside the
                ' collection, and that exception ends in -1 through the Catch below.
                If Not IsNothing(tcMainForm.TabPages.Item(iTabIndex)) Then

                    tcMainForm.SelectTab(iTabIndex)

                    Dim ThisTabPage As TabPage
                    ThisTabPage = tcMainForm.TabPages(iTabIndex)

                    '文件上很有可能没有窗体了,但是还是存在控件
                    If ThisTabPage.HasChildren Then
                        ' Only the first child control is disposed; the page is then reused for
                        ' the new form.
                        ThisTabPage.Controls(0).Dispose()
                    End If

                    ' Text and Name are both set to the new caption so that later calls to
                    ' bizMainFormAddChildForm find this tab by key.
                    ThisTabPage.Text = frmNew.Text
                    ThisTabPage.Name = frmNew.Text

                    frmNew.TopLevel = False
                    frmNew.Parent = ThisTabPage
                    frmNew.FormBorderStyle = Windows.Forms.FormBorderStyle.None
                    frmNew.Dock = DockStyle.Fill

                    tcMainForm.SelectedTab = ThisTabPage

                    frmNew.Show()

                    System.GC.Collect()

                    Return 1
                Else
                    Return 0
                End If

            Else

                Return bizMainFormAddChildForm(tcMainForm, frmNew)

            End If
        Catch err As Exception
            Return -1
        End Try

    End Function

    '已经完成了登录VV的合法性检查,please check it for login.
    Public Function bizTalkSendMsg(ByVal strSendMsg As String, ByVal strVVTo As String) As Integer

        ' An empty message returns 0 and creates no row.
        If strSendMsg.Length = 0 Then
            Return 0
        End If

        Dim dsWDGL As New libUser.dsWdxx
        Dim drWDGL As dsWdxx.文档信息Row
        Dim sComm As New clsTComm

        Try

            drWDGL = dsWDGL.文档信息.New文档信息Row
            ' The row ID comes from GetCZID("321"); after that the local clsTComm instance is no
            ' longer used.
            drWDGL.操作ID = sComm.GetCZID("321")
            sComm = Nothing

            ' The operator field holds the sender and recipient IDs as ",sender,recipient,", so
            ' each ID has a comma on both sides.
            drWDGL.操作员 = "," & sUserMod.gVvUserInfo.VV_ID & "," & strVVTo & ","

            drWDGL.操作时间 = Now
            drWDGL.处理状态 = 0
            ' The message is stored as a document node under the fixed parent "1611", with status
            ' 0, share level 1, node type 1 and not deleted.
            drWDGL.父节点ID = "1611"
            drWDGL.共享等级 = 1
            drWDGL.节点类型 = 1
            drWDGL.删除 = False
            drWDGL.内容 = strSendMsg
            drWDGL.所有人 = sUserMod.gVVUserID
            drWDGL.标题 = "消息:" & sUserMod.gVVUserID & " TO " & strVVTo
            drWDGL.修改人员 = sUserMod.gVVUserID
            drWDGL.修改时间 = Date.Now.ToString

            ' The row is added to the local dataset table before InsertQry. The method returns
            ' InsertQry's result, or -1 on any exception.
            dsWDGL.文档信息.Add文档信息Row(drWDGL)

            Return sUserMod.sVVUser.InsertQry(drWDGL)

        Catch err As Exception
            Return -1
        End Try

    End Function

#End Region

End Class
