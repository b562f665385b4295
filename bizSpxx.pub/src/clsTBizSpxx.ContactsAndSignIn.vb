Imports System.Windows.Forms
Imports PCLASS_B001.pub
Imports PCLASS_C001.pub
Imports libSpxx
Imports libUser
Partial Public Class clsTBizSpxx

#Region "联系人管理"
    ''' <summary>
    ''' Lets the user pick a target path (or builds a fixed path when testing), then writes a header
    ''' line plus one CSV line per VVINFO row. Returns 1 when the file is written, 0 when the dialog
    ''' is cancelled or no file name is given, and -1 when any exception is traced. On a 0 return,
    ''' strSavedFile keeps the caller's value.
    ''' </summary>
    Public Function bizFriendExportContactDataToCsv(ByVal dsVvInfoIn As dsVVInfo, ByRef strSavedFile As String) As Integer
        Dim strSaveFile As String
        'SaveFileDialog 类提示用户选择文件
        Dim Dialog As New Windows.Forms.SaveFileDialog()
        ' In testing mode no dialog is shown, so automated runs never block on the UI. The file
        ' goes under the application's local path instead, using the same name pattern as the
        ' dialog's default name.
        If Not IsTesting Then
            '覆盖前是否发出警告
            Dialog.OverwritePrompt = False
            '默认文件名字符串
            Dialog.FileName = "联系人导出" & sSpxxMod.sSpxx.GetCzID("100") & ".csv"
            '筛选器字符串
            Dialog.Filter = "CSV逗号分隔(*.csv)|*.csv"
            '筛选器索引
            Dialog.FilterIndex = 1
            '用户应用程序在返回前存储初始目录的重置命令
            Dialog.RestoreDirectory = True
            '阻止和弹出对话框
            If Dialog.ShowDialog = Windows.Forms.DialogResult.Cancel Then Return 0
            ' With =, VB treats Nothing as an empty string, so this also catches a blank file
            ' name.
            If Dialog.FileName = Nothing Then
                If Not IsTesting Then
                    MsgBox("请指定要导出的CSV文件", MsgBoxStyle.OkOnly, "提示")
                End If
                Return 0
            End If
            strSaveFile = Dialog.FileName
        Else
            strSaveFile = AppInfo.strLocalAppPath & "\联系人导出" & sSpxxMod.sSpxx.GetCzID("100") & ".csv"
        End If
        ' The path is handed back before anything is written, so a caller that gets -1 still knows
        ' which file was attempted.
        strSavedFile = strSaveFile
        '联系人数据:
        Dim lstReconCsv As New List(Of String)
        Dim strRow As String
        Dim rowVVInfo As dsVVInfo.VVINFORow
        Try
            ' The seven header columns must stay in the same order as the seven fields joined for
            ' each row below.
            strRow = "姓名,移动电话,固定电话,电子邮件,其它联系,商务地址,公司名称"
            lstReconCsv.Add(strRow)
            '逐行提取明细数据:
            For Each rowVVInfo In dsVvInfoIn.VVINFO.Rows
                '含逗号、引号或换行的字段加引号, 字段中的引号写两次
                strRow = String.Join(",", New String() {rowVVInfo.VV_NAME, rowVVInfo.VV_MOBILE, rowVVInfo.VV_TEL, rowVVInfo.VV_MAIL, rowVVInfo.CONT, rowVVInfo.CO_ADDR, rowVVInfo.CO_NAME}.Select( _
                    Function(strField) If(strField.IndexOfAny(New Char() {","c, """"c, ControlChars.Cr, ControlChars.Lf}) < 0, strField, """" & strField.Replace("""", """""") & """")))
                ' A field is written unchanged unless it contains a comma, a double quote, CR or
                ' LF. In that case it is wrapped in quotes and each inner quote is doubled:
                ' Li,Ming becomes "Li,Ming", and 5"x becomes "5""x". Every line is built in memory
                ' first, so an exception on any row means no file is written at all.
                lstReconCsv.Add(strRow)
            Next
            'lines必须是String() 类型，将List(Of String) 转为 String()类型。
            System.IO.File.WriteAllLines(strSaveFile, lstReconCsv.ToArray())
            '输出对话框
            If Not IsTesting Then
                MsgBox("成功导出联系人信息:" & strSaveFile, MsgBoxStyle.Information, "提示")
            End If
            ' WriteAllLines replaces an existing file without asking, because OverwritePrompt is
            ' off. It writes UTF-8 without a byte-order mark.
            Return 1
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            If Not IsTesting Then
                MsgBox("联系人信息导出失败", MsgBoxStyle.Information, "提示")
            End If
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Deletes the grid's selected contacts from the store through DelVVInfoByVVId and from the
    ''' bound dataset. With exactly one row selected, that row is confirmed individually. With
    ''' several, the user picks: Yes confirms each row, No deletes all without asking, Cancel stops.
    ''' Testing mode deletes all without asking. Returns 1 if any row was removed, 0 if none or
    ''' cancelled, and -1 on exception.
    ''' </summary>
    Public Function bizFriendDeleteContactData(ByVal dgvContactIn As Windows.Forms.DataGridView, ByVal dsDataIn As dsVVInfo) As Integer
        Dim bIsRowFound As Boolean = False
        Try
            ' With no selected rows, the method falls through to the final Else and returns 0
            ' without touching the dataset.
            Dim iSelCount As Integer = dgvContactIn.SelectedRows.Count '行
            Dim iAsk As MsgBoxResult
            If iSelCount = 1 Then
                iAsk = MsgBoxResult.Yes
            ElseIf iSelCount > 1 Then
                If Not IsTesting Then
                    iAsk = MsgBox("已选中" & iSelCount.ToString & "条商品，是否逐条确认删除?", MsgBoxStyle.YesNoCancel, "示范商务平台")
                Else
                    iAsk = MsgBoxResult.No
                End If
                If iAsk = MsgBoxResult.Cancel Then
                    Return 0
                End If
            Else
                Return 0
            End If
            Dim Row As Windows.Forms.DataGridViewRow
            Dim dRow As dsVVInfo.VVINFORow
            Dim strInfo As String
            Dim msgAsk As MsgBoxResult
            For Each Row In dgvContactIn.SelectedRows
                ' The grid must be bound through a DataView of the VVINFO table, so each selected
                ' row's bound item is a DataRowView over a typed contact row.
                dRow = CType(Row.DataBoundItem, DataRowView).Row
                If iAsk = MsgBoxResult.Yes Then
                    strInfo = "VV用户ID:" & dRow.VV_ID & ";联系人:" & dRow.VV_NAME & ";商家名称:" & dRow.CO_NAME
                    If Not IsTesting Then
                        msgAsk = MsgBox("确定是否删除商品:" & vbNewLine & strInfo & "?", MsgBoxStyle.YesNoCancel, "示范商务平台")
                    Else
                        msgAsk = MsgBoxResult.Yes
                    End If
                    If msgAsk = MsgBoxResult.Yes Then
                        ' The store is updated before the dataset. If the store call throws, this
                        ' row stays in the table, but rows already deleted earlier in the loop
                        ' stay deleted, and the method returns -1.
                        sSpxxMod.sSpxx.DelVVInfoByVVId(dRow.VV_ID)
                        dsDataIn.VVINFO.RemoveVVINFORow(dRow)
                        bIsRowFound = True
                    ElseIf msgAsk = MsgBoxResult.Cancel Then
                        ' Cancel at any row stops at once. Rows already deleted stay deleted,
                        ' AcceptChanges is skipped, and 0 is returned even though some rows may
                        ' have been removed.
                        Return 0
                    End If
                Else
                    sSpxxMod.sSpxx.DelVVInfoByVVId(dRow.VV_ID)
                    dsDataIn.VVINFO.RemoveVVINFORow(dRow)
                    bIsRowFound = True
                End If
            Next
            ' Commits the table's pending state, so the removals are not left as pending changes
            ' for later updates.
            dsDataIn.AcceptChanges()
            If bIsRowFound Then
                Return 1
            Else
                Return 0
            End If
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            Return -1
        End Try
    End Function
    '//--- 按关键字或号码过滤查询 ---//
    Public Function bizFriendFilterByKeyword(ByVal strKeyword As String, ByVal dsVVInfoIn As dsVVInfo, ByRef tblVVInfo As DataTable) As Integer
        ' Builds a DataTable.Select filter from the keyword. A numeric keyword such as 138 gives
        ' (VV_ID = 138) or (VV_MOBILE like '%138%') or (CONT like '%138%'). Any other keyword is
        ' matched as a substring of name, mail, mobile or CONT. Returns 1 if the result has rows,
        ' 0 if not, and -1 if Select or the copy throws.
        Try
            Dim strExpression As String
            If Not String.IsNullOrEmpty(strKeyword) Then
                If IsNumeric(strKeyword) Then
                    strExpression = "(VV_ID = " & strKeyword & ") or " & "(VV_MOBILE like '%" & strKeyword & "%') or " & "(CONT like '%" & strKeyword & "%')  "
                Else
                    If Not String.IsNullOrEmpty(strKeyword) Then
                        '通配符和方括号放进方括号, 按原字符匹配
                        Dim strLikeKey As String = System.Text.RegularExpressions.Regex.Replace(strKeyword.Replace("'", "''"), "[\[\]*%]", "[$0]")
                        strExpression = "(VV_NAME like '%" & strLikeKey & "%') or " & "(VV_MAIL like '%" & strLikeKey & "%') or " & _
                                   "(VV_MOBILE like '%" & strLikeKey & "%') or " & "(CONT like '%" & strLikeKey & "%')  "
                    Else
                        strExpression = ""
                    End If
                End If
                Dim drArr() As DataRow
                drArr = dsVVInfoIn.VVINFO.Select(strExpression)
                ' Clone copies only the schema. ImportRow then copies each match into the new
                ' table, so changes to the filtered result do not affect dsVVInfoIn.
                tblVVInfo = dsVVInfoIn.VVINFO.Clone
                tblVVInfo.Rows.Clear()
                Dim aDataRow As DataRow
                For Each aDataRow In drArr
                    tblVVInfo.ImportRow(aDataRow)
                Next
            Else
                ' With an empty keyword the caller gets the source table itself rather than a
                ' copy, so edits to the result do reach dsVVInfoIn.
                tblVVInfo = dsVVInfoIn.VVINFO
            End If
            If tblVVInfo.Rows.Count > 0 Then
                Return 1
            Else
                Return 0
            End If
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            Return -1
        End Try
    End Function
#End Region

#Region "企业及用户管理和权限控制"
    '登录        
    Private Sub bizSetServiceVVUserInfo(ByVal strCoId As String, ByVal strVVId As String)
        ' Copies the company ID and user ID into the user module's globals and into the sSpxx and
        ' sCsb service objects, and sets the user row's WORKGROUP to the company ID. Callers load
        ' sUserMod.gVvUserInfo first, because the later steps read from it.
        sUserMod.gVvCoId = strCoId
        sUserMod.gVVUserID = strVVId
        sSpxxMod.sSpxx.gVvCoId = sUserMod.gVvCoId
        sSpxxMod.sSpxx.gVvUserId = sUserMod.gVVUserID
        sSpxxMod.sCsb.gVvCoId = sUserMod.gVvCoId
        sSpxxMod.sCsb.gVvId = sUserMod.gVVUserID
        sUserMod.gVvUserInfo.WORKGROUP = sUserMod.gVvCoId
    End Sub
    ''' <summary>
    ''' Login entry point. It checks the password through the routine for the current DbType. On OK,
    ''' it derives AppType from the checkboxes, reloads AppInfo, and pushes the IDs into the
    ''' services. It also adds the company and user to the combo lists and saves them, the encrypted
    ''' user row and AppType as defaults for the next start. If DbType matches no case, the result
    ''' keeps its default value, which is None.
    ''' </summary>
    Public Function bizUserIsPwdChkPassed(ByRef coList As ComboBox.ObjectCollection, ByRef userList As ComboBox.ObjectCollection, _
                                ByVal strCo As String, ByVal strUser As String, ByVal strPass As String, _
                                ByVal bFrontChecked As Boolean, ByVal bBackFreChecked As Boolean, ByVal bBackNorChecked As Boolean, ByVal bBackVipChecked As Boolean, _
                                ByRef iRetryCount As Integer, _
                                ByVal strProductVersion As String) As Windows.Forms.DialogResult
        Dim UIResult As DialogResult
        Select Case DbType
            Case EnumDbType.DbTypeAccess, EnumDbType.DbTypeSqlServer
                UIResult = bizUserIsPwdChkSLoginAndNLoginPasswd(strCo, strUser, strPass, strProductVersion, iRetryCount)
            Case EnumDbType.DbTypeWserver
                UIResult = bizUserIsPwdChkWloginPasswd(strCo, strUser, strPass, iRetryCount)
        End Select
        If UIResult = DialogResult.OK Then
            '已经在 Sub bizUserIsPwdChkWloginPasswd 或 Sub bizUserIsPwdChkSLoginAndNLoginPasswd 中获取到用户信息
            sUserMod.gVvCoId = strCo
            sUserMod.gVVUserID = sUserMod.gVvUserInfo.VV_ID
            '本地主机
            Dim sHost As New clsTHost
            Dim strLocalIp As String = sHost.LocalIp
            bizUserGetAppType(bFrontChecked, bBackFreChecked, bBackNorChecked, bBackVipChecked)
            AppInfo = bizGetApplicationInfo()
            bizSetServiceVVUserInfo(strCo, sUserMod.gVVUserID)
            If Not IsNothing(coList) Then
                If Not coList.Contains(strCo) Then
                    coList.Add(strCo)
                End If
            End If
            If Not IsNothing(userList) Then
                If Not userList.Contains(strUser) Then
                    userList.Add(strUser)
                End If
            End If
            sSpxxMod.sCsb.SetVVUserIdDefault(sUserMod.gVVUserID)
            ' The user row is serialized, encrypted and saved under the user ID. This is the
            ' cached copy that bizUserIsPwdChkSLoginAndNLoginPasswd looks up and decrypts for its
            ' local password check.
            Dim UserInfoEncrypt As String = sEncry.EncryptString(sUserMod.sVVUser.GetUserPropStr(sUserMod.gVvUserInfo))
            sSpxxMod.sCsb.SetNewVVUserInfo(sUserMod.gVVUserID, UserInfoEncrypt)
            sSpxxMod.sCsb.SetVVCoIdDefault(strCo)
            ' Saves the AppType just set by bizUserGetAppType, which bizUserGetDefaultValues
            ' restores on the next start.
            sSpxxMod.sCsb.SetProgramTypeDefault(AppType)
            clsTTrace.TraceInformation("登陆", sUserMod.gVvUserInfo.VV_ID.ToString, "用户登陆")
        End If
        ' Example: the count comes in at 4 and the check fails, so the callee raises it to 5; 5 >
        ' 4 gives Abort. This test runs after the success branch too, so a count already above 4
        ' yields Abort even when the password was accepted.
        If iRetryCount > 4 Then
            UIResult = DialogResult.Abort
        End If
        Return UIResult '返回对话框的结果
    End Function
    ''' <summary>
    ''' Administrator login. It works only when AppType (kept from earlier) is a W-login or S-login
    ''' front type; any other type returns Abort at once without changing the counter. The password
    ''' is encrypted with sSafe.EnCrypt before the check, so encrypted forms are compared. Unlike
    ''' the normal login, AppType is not recomputed from the checkboxes.
    ''' </summary>
    Public Function bizUserIsPwdChkAdmPassed(ByRef coList As ComboBox.ObjectCollection, ByRef userList As ComboBox.ObjectCollection, _
                            ByVal strCo As String, ByVal strUser As String, ByVal strPass As String, _
                            ByVal bFrontChecked As Boolean, ByVal bBackFreChecked As Boolean, ByVal bBackNorChecked As Boolean, ByVal bBackVipChecked As Boolean, _
                            ByRef iRetryCount As Integer, _
                            ByVal strProductVersion As String) As Windows.Forms.DialogResult
        Dim UIResult As DialogResult
        Dim bIsAdmLegal As Boolean = False
        If AppType = EnumAppType.SpxxWLoginFron Then
            bIsAdmLegal = sUserMod.sVVUser.CheckAdminPass(sUserMod.gVvUserInfo, strUser, sSafe.EnCrypt(strPass))
        ElseIf AppType = EnumAppType.SpxxSLoginFron Then
            bIsAdmLegal = sUserMod.sVVUser.CheckSuAdminPass(sUserMod.gVvUserInfo, strUser, sSafe.EnCrypt(strPass))
        Else
            Return DialogResult.Abort
        End If
        If bIsAdmLegal Then
            UIResult = DialogResult.OK
            sUserMod.gVVUserID = sUserMod.gVvUserInfo.VV_ID
            AppInfo = bizGetApplicationInfo()
            bizSetServiceVVUserInfo(strCo, sUserMod.gVVUserID)
            If Not IsNothing(coList) Then
                If Not coList.Contains(strCo) Then
                    coList.Add(strCo)
                End If
            End If
            If Not IsNothing(userList) Then
                If Not userList.Contains(strUser) Then
                    userList.Add(strUser)
                End If
            End If
            sSpxxMod.sCsb.SetVVUserIdDefault(sUserMod.gVVUserID)
            Dim UserInfoEncrypt As String = sEncry.EncryptString(sUserMod.sVVUser.GetUserPropStr(sUserMod.gVvUserInfo))
            sSpxxMod.sCsb.SetNewVVUserInfo(sUserMod.gVVUserID, UserInfoEncrypt)
            ' gVvCoId here is the strCo that bizSetServiceVVUserInfo has just stored.
            sSpxxMod.sCsb.SetVVCoIdDefault(sUserMod.gVvCoId)
            sSpxxMod.sCsb.SetProgramTypeDefault(AppType)
            clsTTrace.TraceInformation("登陆", sUserMod.gVvUserInfo.VV_ID.ToString, "用户登陆")
        Else
            UIResult = DialogResult.None
            If Not IsTesting Then
                MsgBox("用户或密码不对或权限受限,请检查", MsgBoxStyle.Information, "提示")
            End If
            ' Each failed administrator check raises the shared counter. On the fifth failure
            ' (count 5 > 4) the method returns Abort.
            iRetryCount += 1
        End If
        If iRetryCount > 4 Then
            UIResult = DialogResult.Abort
        End If
        Return UIResult '返回对话框的结果
    End Function

    ''' <summary>
    ''' Checks only that a connection is configured, not that it opens. Access needs the local data
    ''' file to exist, SQL Server needs a non-empty NConnectionString, and the remote server needs a
    ''' non-empty WSSMDB definition. Any other DbType gives False.
    ''' </summary>
    Public Function bizIsDbConnectReady() As Boolean
        If DbType = EnumDbType.DbTypeAccess Then
            Dim strDbFileName As String = GetLocalDataFileName()
            If IO.File.Exists(strDbFileName) Then
                Return True
            Else
                Return False
            End If
        ElseIf DbType = EnumDbType.DbTypeSqlServer Then
            If sConfig.GetConfigValue("NConnectionString").Length > 0 Then
                Return True
            Else
                Return False
            End If
        ElseIf DbType = EnumDbType.DbTypeWserver Then
            If sSpxxMod.sGCsb.GetDbConnectDefine("WSSMDB").Length > 0 Then
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function
#Region "权限控制"
    ''' <summary>
    ''' Rights are enforced only when an administrator exists and the global parameter EnableRight
    ''' equals "YES"; otherwise every user passes. Front types need the user's POS right and back
    ''' types need the admin right. S-login and W-login front types are always refused, and FastBack
    ''' is always allowed. An AppType not listed leaves isOk False, which refuses the login. The
    ''' refusal message is shown even in testing mode.
    ''' </summary>
    Public Function bizIsUserRightPassed() As Boolean
        '管理权限控制:员工加入系统后，获得用户才能使用相应的系统的权限:
        If sSpxxMod.sSpxx.IsExistVVAdmin() Then
            Dim strEnableRight As String = sSpxxMod.sCsb.GetGlobalParaMemo("EnableRight", clsTCsb.EffectRange.AllUserEftRange)
            If strEnableRight = "YES" Then
                '验证当前用户是否有相应的权限:
                Dim strUserId As String = sUserMod.gVvUserInfo.VV_ID
                Dim strUserCoId As String = sUserMod.gVvCoId
                Dim isOk As Boolean = False
                Select Case AppType
                    Case EnumAppType.SpxxNLoginFron, EnumAppType.acCustomer, EnumAppType.sslCustomer
                        isOk = sSpxxMod.sSpxx.CheckVVPosRightByVVId(strUserId)
                    Case EnumAppType.SpxxNLoginBack, EnumAppType.SpxxVipBack, EnumAppType.acProvider, EnumAppType.sslProvider
                        isOk = sSpxxMod.sSpxx.CheckVVAdminRightByVVId(strUserId)
                    Case EnumAppType.SpxxSLoginFron
                        isOk = False
                    Case EnumAppType.SpxxWLoginFron
                        isOk = False
                    Case EnumAppType.SpxxFastBack
                        isOk = True
                End Select
                If Not isOk Then
                    '没有权限
                    MsgBox("已启用权限管理，该用户没有登陆权限，请联系管理员。", MsgBoxStyle.OkOnly, "系统提示")
                    Return False
                End If
                Return True
            Else
                Return True
            End If
        Else
            Return True
        End If
    End Function
#End Region

    ''' <summary>
    ''' Restores the saved AppType and the saved company/user defaults for the login form. Whether
    ''' the user range is Nothing alone decides the outcome: if it is set, the combos are filled and
    ''' the checkbox defaults are chosen (iReturn 1); if it is Nothing, nothing is filled (iReturn
    ''' 0). An exception gives -1.
    ''' </summary>
    Public Function bizUserGetDefaultValues(ByRef coList As ComboBox.ObjectCollection, ByRef userList As ComboBox.ObjectCollection) As clsTResult.rltLoginInfo
        Dim rltReturn As New clsTResult.rltLoginInfo
        Try
            AppType = sSpxxMod.sCsb.GetProgramTypeDefault()
            '取默认的登陆信息:
            rltReturn.strVVUserRange = sSpxxMod.sCsb.GetVVUserRange
            rltReturn.strVVUserID = sSpxxMod.sCsb.GetVVUserIdDefault()
            rltReturn.strVVUserInfos = sSpxxMod.sCsb.GetVVUserInfos
            rltReturn.strVVCoRange = sSpxxMod.sCsb.GetVVCoRange()
            rltReturn.strVVCoID = sSpxxMod.sCsb.GetVVCoIdDefault
            If Not IsNothing(rltReturn.strVVUserRange) Then
                If Not IsNothing(coList) Then
                    coList.AddRange(rltReturn.strVVCoRange)
                End If
                If Not IsNothing(userList) Then
                    userList.AddRange(rltReturn.strVVUserRange)
                End If
                '选择缺省的登陆类型
                Select Case AppType
                    ' Each AppType turns on the checkboxes that bizUserGetAppType maps back to it.
                    ' For example, SpxxVipBack sets Back and Vip, and any unlisted type falls back
                    ' to Back plus Nor.
                    Case EnumAppType.sslCustomer
                        rltReturn.bFrontChecked = True
                    Case EnumAppType.sslProvider
                        rltReturn.bBackChecked = True
                    Case EnumAppType.acCustomer
                        rltReturn.bFrontChecked = True
                    Case EnumAppType.acProvider
                        rltReturn.bBackChecked = True
                    Case EnumAppType.SpxxNLoginFron
                        rltReturn.bFrontChecked = True
                        rltReturn.bNorChecked = True
                    Case EnumAppType.SpxxFastBack
                        rltReturn.bFreChecked = True
                        rltReturn.bBackChecked = True
                    Case EnumAppType.SpxxNLoginBack
                        rltReturn.bNorChecked = True
                        rltReturn.bBackChecked = True
                    Case EnumAppType.SpxxVipBack
                        rltReturn.bVipChecked = True
                        rltReturn.bBackChecked = True
                    Case Else
                        rltReturn.bBackChecked = True
                        rltReturn.bNorChecked = True
                End Select
                rltReturn.iReturn = 1
            Else
                rltReturn.iReturn = 0
            End If
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            rltReturn.iReturn = -1
        End Try
        Return rltReturn
    End Function
    ''' <summary>
    ''' Remote-server password check. If the company equals the user name, or the user name is blank
    ''' while a company is given, the company name is used as the login. If both are filled and
    ''' differ, the user name is used. For example, company abc with a blank user checks abc. Every
    ''' failure path, including a blank company or an unready server, raises the counter and returns
    ''' None.
    ''' </summary>
    Private Function bizUserIsPwdChkWloginPasswd(ByVal strCo As String, ByVal strUser As String, ByVal strPass As String, ByRef iRetryCount As Integer) As Windows.Forms.DialogResult
        If IsDbReady Then
            Dim bOk As Boolean
            If strCo = strUser Or (strCo.Length > 0 And strUser.Length = 0) Then
                bOk = sUserMod.sVVUser.CheckWPosUserPass(sUserMod.gVvUserInfo, strCo, sSafe.EnCrypt(strPass))
                If bOk Then
                    Return DialogResult.OK
                Else
                    If Not IsTesting Then
                        MsgBox("用户或密码不对或权限受限,请检查", MsgBoxStyle.Information, "提示")
                    End If
                    iRetryCount += 1
                    Return DialogResult.None
                End If
            ElseIf strCo.Length > 0 And strUser.Length > 0 Then
                bOk = sUserMod.sVVUser.CheckWPosUserPass(sUserMod.gVvUserInfo, strUser, sSafe.EnCrypt(strPass))
                If bOk Then
                    Return DialogResult.OK
                Else
                    If Not IsTesting Then
                        MsgBox("用户或密码不对或权限受限,请检查", MsgBoxStyle.Information, "提示")
                    End If
                    iRetryCount += 1
                    Return DialogResult.None
                End If
            Else
                If Not IsTesting Then
                    MsgBox("请输入企业名和用户名", MsgBoxStyle.Information, "提示")
                End If
                iRetryCount += 1
                Return DialogResult.None
            End If
        Else
            If Not IsTesting Then
                MsgBox("很抱歉,无法连接远程服务器,请稍候再试", MsgBoxStyle.Information, "提示")
            End If
            iRetryCount += 1
            Return DialogResult.None
        End If
    End Function

    ''' <summary>
    ''' Two-stage check. First, the cached encrypted user info is looked up by user name, decrypted
    ''' into gVvUserInfo, and its VV_PWD is compared with the encrypted password. Then, if the
    ''' server is ready, the server's verdict replaces the cached result. Offline, the cached result
    ''' stands. If the name is not in the cache, the result stays None and the counter is not
    ''' raised.
    ''' </summary>
    Private Function bizUserIsPwdChkSLoginAndNLoginPasswd(ByVal strCo As String, ByVal strUser As String, ByVal strPass As String, ByVal strProductVersion As String, ByRef iRetryCount As Integer) As Windows.Forms.DialogResult
        Dim UIResult As DialogResult
        Dim strUserInfo As String = Nothing
        Dim hsVVUserInfo As New Hashtable
        Dim dsUser As dsVVUser
        Dim strUserName As String
        Dim strPassword As String
        hsVVUserInfo = sSpxxMod.sCsb.GetVVUserInfos
        strUserName = strUser
        strPassword = strPass
        dsUser = New dsVVUser
        ' Starts from a fresh row of a new dataset, so fields from a previously logged-in user are
        ' never reused by either check.
        sUserMod.gVvUserInfo = dsUser.VVUSERS.NewVVUSERSRow
        '//--- 内部对象 ---//
        If Not IsNothing(hsVVUserInfo) Then
            strUserInfo = hsVVUserInfo.Item(strUserName)
            If Not IsNothing(strUserInfo) Then
                strUserInfo = sEncry.DecryptString(strUserInfo)
                sUserMod.gVvUserInfo = sUserMod.sVVUser.GetUserPropRow(strUserInfo, sUserMod.gVvUserInfo)
                If sSafe.EnCrypt(strPassword) = sUserMod.gVvUserInfo.VV_PWD Then
                    UIResult = DialogResult.OK
                ElseIf Not IsDbReady Then '服务器可用时由下面的远程检查计数
                    If iRetryCount > 4 Then
                        UIResult = DialogResult.Abort
                    Else
                        iRetryCount += 1
                        UIResult = DialogResult.None
                    End If
                End If
            End If
        End If
        '//--- 远程服务器 ---//
        If IsDbReady Then
            If sUserMod.sVVUser.CheckPassAndGetUserInfo(sUserMod.gVvUserInfo, strUserName, sSafe.EnCrypt(strPassword)) Then
                UIResult = DialogResult.OK
            Else
                If Not IsTesting Then
                    MsgBox("用户或密码不对,请检查", MsgBoxStyle.Information, "提示")
                End If
                ' Here the limit is tested before the increment. Example: a count of 4 becomes 5
                ' and the result is None, and the caller's own test then turns 5 into Abort.
                If iRetryCount > 4 Then
                    UIResult = DialogResult.Abort
                Else
                    iRetryCount += 1
                    UIResult = DialogResult.None
                End If
            End If
        Else
            ' Offline, the message is shown for any result other than OK, including a user name
            ' that is not in the cache.
            If Not UIResult = DialogResult.OK Then
                If Not IsTesting Then
                    MsgBox("用户或密码不对,请检查", MsgBoxStyle.Information, "提示")
                End If
            End If
            If iRetryCount > 4 Then
                UIResult = DialogResult.Abort
            End If
        End If
        If IsNothing(UIResult) Then
            UIResult = DialogResult.None
        End If
        Return UIResult
    End Function

    ''' <summary>
    ''' Sets the AppType field from DbType and the login checkboxes and returns it. For Access,
    ''' Front wins; otherwise the back flags are tried in the order Fre, Nor, Vip. If no box is set,
    ''' AppType keeps its previous value. For SQL Server and the remote server, only the Front flag
    ''' matters.
    ''' </summary>
    Private Function bizUserGetAppType(ByVal bFrontChecked As Boolean, ByVal bBackFreChecked As Boolean, ByVal bBackNorChecked As Boolean, ByVal bBackVipChecked As Boolean) As EnumAppType
        Select Case DbType
            Case EnumDbType.DbTypeAccess
                If bFrontChecked Then
                    AppType = EnumAppType.SpxxNLoginFron
                Else
                    If bBackFreChecked Then
                        AppType = EnumAppType.SpxxFastBack
                    ElseIf bBackNorChecked Then
                        AppType = EnumAppType.SpxxNLoginBack
                    ElseIf bBackVipChecked Then
                        AppType = EnumAppType.SpxxVipBack
                    End If
                End If
            Case EnumDbType.DbTypeSqlServer
                If bFrontChecked Then
                    AppType = EnumAppType.acCustomer
                Else
                    AppType = EnumAppType.acProvider
                End If
            Case EnumDbType.DbTypeWserver
                If bFrontChecked Then
                    AppType = EnumAppType.sslCustomer
                Else
                    AppType = EnumAppType.sslProvider
                End If
        End Select
        Return AppType
    End Function
#End Region

#Region "未归类函数[从2.2.1.6每日一版代码]"

    ''' <summary>
    ''' Holds the most recently created data-access object; bizGetLocalDataObject overwrites it on
    ''' each call.
    ''' </summary>
    Private sDataMe As Object

    ''' <summary>
    ''' Creates and connects the data object that matches DbType. If DbType matches none of the
    ''' three, the value left from an earlier call is returned unchanged.
    ''' </summary>
    Private Function bizGetLocalDataObject() As Object
        If DbType = EnumDbType.DbTypeAccess Then
            '本地Access数据库
            sDataMe = New clsTMdb
            ' The helper returns Nothing when connecting fails, so sDataMe can end up Nothing.
            sDataMe = GetLocalDataObjectLocalMdb(sDataMe)
        ElseIf DbType = EnumDbType.DbTypeSqlServer Then
            '本地SQL数据库
            sDataMe = New clsTSql
            sDataMe = GetLocalDataObjectLocalSql(sDataMe)
        ElseIf DbType = EnumDbType.DbTypeWserver Then
            '远程SQL数据库
            sDataMe = New clsTSql
            sDataMe = GetLocalDataObjectRemoteSql(sDataMe)
        End If
        Return sDataMe
    End Function

    ''' <summary>
    ''' Records the local file path as both server and connection in newAppInfo. It then sets the
    ''' file's attributes to Normal, so a read-only or hidden flag does not get in the way, before
    ''' opening it. Any failure is traced and Nothing is returned.
    ''' </summary>
    Private Function GetLocalDataObjectLocalMdb(ByVal DataMdb As clsTMdb) As clsTMdb
        Try
            Dim strFile As String = GetLocalDataFileName()
            newAppInfo.strDbServer = strFile
            newAppInfo.strDbConn = strFile
            System.IO.File.SetAttributes(strFile, IO.FileAttributes.Normal)
            DataMdb.ConnToAccess(strFile, "admin", "<ACCESS_DB_PASSWORD>")
            Return DataMdb
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Picks the settings/database initialiser that matches DbType, and returns Nothing for any
    ''' other type.
    ''' </summary>
    Public Function bizInitLocalCsbAndDb() As clsTCsb
        If DbType = EnumDbType.DbTypeAccess Then
            Return InitLocalCsbMdb()
        ElseIf DbType = EnumDbType.DbTypeSqlServer Then
            Return InitLocalCsbLocalSql()
        ElseIf DbType = EnumDbType.DbTypeWserver Then
            Return InitLocalCsbRemoteSql()
        Else
            Return Nothing
        End If
    End Function

#End Region

End Class
