' Applies stocktake counts to stock, moves counts taken on a mobile device from the remote store
' into the local one, creates, edits, deletes and searches member records and their point
' spending, and loads supplier and contact lists. Counts travel from the remote store into a grid,
' then into the local store through bizYdpdDownloadMobilePdData, and finally into stock through
' bizPdxxUpdateKcxxByPdResult, which clears the local counts once every row is applied. Member
' methods build typed HYXX or HYJF rows stamped with the current user's VV_ID and hand them to
' sSpxxMod.sSpxx. The shared IsTesting flag suppresses every message box and makes each
' confirmation count as Yes. Most methods trace an exception and report it as -1.
Option Strict Off
Option Explicit On
Imports libSpxx.PubConstant
Imports libSpxx
Imports PCLASS_B001.pub


Partial Public Class clsTBizSpxx
    ''' <summary>
    ''' Returns 0 when there is nothing to apply or the user answers No, -1 after a traced
    ''' exception, and otherwise the number of rows that AddKcsl accepted.
    ''' </summary>
    Public Function bizPdxxUpdateKcxxByPdResult(ByRef dsPdxxIn As DataSet) As Integer
        Dim dsKcxx As DataSet
        Dim row As DataRow
        Try
            Dim iRowsCount As Integer = 0
            ' dsPdxxIn is only checked for emptiness here. The rows actually applied are read
            ' afresh from the local store by GetLocalPdxx2Kcxx.
            If dsPdxxIn.Tables(0).Rows.Count = 0 Then
                If Not IsTesting Then
                    MsgBox("无盘点数据可更新!", MsgBoxStyle.OkOnly + MsgBoxStyle.ApplicationModal, "惠达商店")
                End If
                Return 0
            End If
            Dim iAsk As MsgBoxResult = MsgBoxResult.Yes
            If Not IsTesting Then
                iAsk = MsgBox("更新库存后将完成盘点过程,盘点信息将被清除,确定进行该操作吗?", MsgBoxStyle.ApplicationModal + MsgBoxStyle.YesNo + MsgBoxStyle.ApplicationModal, "惠达商店")
            End If
            If iAsk = MsgBoxResult.Yes Then
                dsKcxx = New DataSet
                dsKcxx = sSpxxMod.sSpxx.GetLocalPdxx2Kcxx(dsKcxx)
                For Each row In dsKcxx.Tables(0).Rows
                    ' Each row becomes one stocktake-adjustment call that carries its 操作ID, 盈亏数量
                    ' and 预设售价 columns. The row items are Objects and are converted late because
                    ' Option Strict is Off. Only calls that return more than zero are counted.
                    If sSpxxMod.sSpxx.AddKcsl(EnumKcbdType.盘点调整, sUserMod.gVvUserInfo.VV_ID.ToString, row.Item("操作ID"), row.Item("盈亏数量"), row.Item("预设售价")) > 0 Then
                        iRowsCount += 1
                    End If
                Next
                ' The local stocktake is cleared only when every row was adjusted. Otherwise it
                ' stays, and the next update applies what is still missing: the adjusted rows'
                ' counts now equal their stock.
                If iRowsCount > 0 AndAlso iRowsCount = dsKcxx.Tables(0).Rows.Count Then
                    sSpxxMod.sSpxx.TruncateLocalPdxx()
                End If
            End If
            Return iRowsCount
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' This method has no Try, so a failure in InsertRemotePdxx reaches the caller. The company and
    ''' user ids come from the shared sUserMod state.
    ''' </summary>
    Public Function bizMobileSetMobilePdData(ByVal strSptm As String, ByVal dSpxxCount As Integer) As Integer
        Return sSpxxMod.sGSpxx.InsertRemotePdxx(strSptm, dSpxxCount, sUserMod.gVvCoId, sUserMod.gVVUserID)
    End Function

    ''' <summary>
    ''' dsPdxxIn is ByRef, so the caller receives whatever DataSet GetRemotePdxx returns, filtered
    ''' by the current user's VV_ID. The result is that set's PDXX row count, or 0 when IsNotRowNull
    ''' rejects it.
    ''' </summary>
    Public Function bizMobileGetMobilePdData(ByRef dsPdxxIn As dsPdxx) As Integer
        Try
            dsPdxxIn.Clear()
            dsPdxxIn = sSpxxMod.sGSpxx.GetRemotePdxx(dsPdxxIn, sUserMod.gVvUserInfo.VV_ID)
            If sSpxxMod.sSpxx.IsNotRowNull(dsPdxxIn) Then
                Return dsPdxxIn.PDXX.Rows.Count
            End If
            Return 0
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Only selected grid rows are handled. Each one is inserted locally, removed from the remote
    ''' store and then deleted from the bound table. The loop runs from the last row to the first
    ''' because a deleted DataRow drops out of the default DataView, which shifts the grid rows
    ''' below it. Going backwards keeps the indices that remain valid.
    ''' </summary>
    Public Function bizYdpdDownloadMobilePdData(ByVal dgvIn As Windows.Forms.DataGridView) As Integer
        Dim iRows As Integer
        ' The local table is created or altered before the IsDbReady check, so this step runs even
        ' when the method then returns 0.
        sSpxxMod.sSpxx.CreateOrAlterTablePdxx()
        Dim iRowsCount As Integer = 0
        If IsDbReady Then
            Try
                Dim lDgvRow As DataGridViewRow
                Dim lRow As dsPdxx.PDXXRow
                For iRows = dgvIn.RowCount - 1 To 0 Step -1
                    lDgvRow = dgvIn.Rows(iRows)
                    If Not IsNothing(lDgvRow.Cells("colSelect")) Then
                        ' Under Option Strict Off the cell value is converted to Boolean, and a
                        ' value of Nothing counts as False.
                        If lDgvRow.Cells("colSelect").Value Then
                            lRow = DirectCast(DirectCast(lDgvRow.DataBoundItem, DataRowView).Row, dsPdxx.PDXXRow)
                            sSpxxMod.sSpxx.InsertPdxx(lRow)
                            ' The steps run in a fixed order: local insert, remote delete, then
                            ' grid delete. An exception stops the whole loop at that row. For
                            ' example, with three rows selected and a failure on the second, the
                            ' method returns 1.
                            sSpxxMod.sGSpxx.DelRemotePdxx(lRow.CZY, lRow.SPTM, lRow.PDSL, lRow.PDDATE)
                            lRow.Delete()
                            iRowsCount += 1
                        End If
                    End If
                Next
            Catch ex As Exception
                clsTTrace.TraceError(ex)
            End Try
        End If
        Return iRowsCount
    End Function

    ''' <summary>
    ''' If the current row is Unchanged, a new row is added and filled. A row that is already Added
    ''' or Modified is overwritten in place. When there is no current item, Current is Nothing,
    ''' reading .Row throws, and the method returns -1.
    ''' </summary>
    Public Function bizSetHyxxNewRowDefaultValue(ByVal BindingSourceIn As Windows.Forms.BindingSource) As Integer
        Try
            BindingSourceIn.ResetBindings(False)
            Dim rowLocal As DataRow
            rowLocal = DirectCast(BindingSourceIn.Current, DataRowView).Row
            If rowLocal.RowState = DataRowState.Unchanged Then
                BindingSourceIn.AddNew()
                rowLocal = DirectCast(BindingSourceIn.Current, DataRowView).Row
            End If
            If Not IsNothing(rowLocal) Then
                With DirectCast(rowLocal, dsHyxx.HYXXRow)
                    .NAME = ""
                    .ID = ""
                    .USESTATE = True
                    .STARTDATE = Today()
                    ' The membership runs from today until ten years from today.
                    .ENDDATE = Today.AddYears(10)
                    ' This is the same GetCzID("311") call that bizHyxxAddNewRow uses, so rows
                    ' started on either path get their CZID from one source.
                    .CZID = sSpxxMod.sSpxx.GetCzID("311")
                End With
                BindingSourceIn.ResetBindings(False)
                Return 1
            End If
            Return 0
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            If Not IsTesting Then
                MsgBox("出错了:" + ex.Message)
            End If
            Return -1
        End Try

    End Function
    ''' <summary>
    ''' Both card number and name must be non-empty. If either is empty, rlt is returned without
    ''' being filled and no insert is tried. The lengths are read outside the Try, so a Nothing
    ''' argument throws to the caller.
    ''' </summary>
    Public Function bizHyxxAddNewRow( _
                    ByVal strCard As String, _
                    ByVal strUserName As String, _
                    ByVal strCardType As String, _
                    ByVal strIdCard As String, _
                    ByVal strTel As String, _
                    ByVal strMemo As String, _
                    ByVal dtStartDate As Date, _
                    ByVal dtEndDate As Date, _
                    ByVal bEnable As Boolean, _
                    ByVal strAddress As String) As clsTResult.rltHyxxHyxx
        Dim rlt As New clsTResult.rltHyxxHyxx
        If strCard.Length > 0 And strUserName.Length > 0 Then
            Try
                Dim dsHyxxNew As New dsHyxx
                Dim drNew As dsHyxx.HYXXRow
                ' The row comes from a throwaway dsHyxx and is never added to a table. InsertHyxx
                ' receives it detached.
                drNew = dsHyxxNew.HYXX.NewHYXXRow()
                drNew.CZY = sUserMod.gVvUserInfo.VV_ID.ToString
                drNew.CZID = sSpxxMod.sSpxx.GetCzID("311")
                drNew.CARDTYPE = strCardType
                drNew.NAME = strUserName
                drNew.ID = strCard
                drNew.IDCARD = strIdCard
                drNew.MOBILE = strTel
                drNew.MEMOINFO = strMemo
                ' A new member starts with every counter at zero. bizHyxxModiRow copies these
                ' counters from the existing row instead.
                drNew.SCORE = 0
                drNew.STARTDATE = dtStartDate
                drNew.ENDDATE = dtEndDate
                drNew.GRADE = 0
                drNew.USEDCOUNT = 0
                drNew.USEDSCORE = 0
                If Not bEnable Then
                    drNew.USESTATE = False
                Else
                    drNew.USESTATE = True
                End If
                drNew.ADDR = strAddress
                ' The outcomes are 1 with a success message, 0 with the failure text (also shown
                ' in a message box outside testing), and -1 carrying the exception message.
                If sSpxxMod.sSpxx.InsertHyxx(drNew) > 0 Then
                    rlt.strReturn = "会员:" + strUserName + "信息，保存成功！"
                    rlt.iReturn = 1
                Else
                    If Not IsTesting Then
                        MsgBox("会员:" + strUserName + "信息保存失败,请检查")
                    End If
                    rlt.strReturn = "会员:" + strUserName + "信息保存失败,请检查"
                    rlt.iReturn = 0
                End If
            Catch ex As Exception
                clsTTrace.TraceError(ex)
                rlt.strReturn = ex.Message
                rlt.iReturn = -1
            End Try
        End If
        Return rlt
    End Function

    ''' <summary>
    ''' With rMsgAll other than Yes the member is deleted without asking, and the method reports 1
    ''' whatever DelLocalHyxx returns. With Yes, the user is asked, and a Yes answer reports
    ''' DelLocalHyxx's own result.
    ''' </summary>
    Public Function bizHyxxDeleteRow(ByVal rowHyxx As dsHyxx.HYXXRow, _
                                             ByVal rMsgAll As MsgBoxResult, _
                                             ByRef dsHyxxIn As dsHyxx) As clsTResult.rltHyxxHyxx
        Dim rlt As New clsTResult.rltHyxxHyxx
        Try
            If rMsgAll = MsgBoxResult.Yes Then
                Dim strInfo As String = "会员:" + rowHyxx.ID + ";姓名:" + rowHyxx.NAME
                Dim iAsk As MsgBoxResult
                If Not IsTesting Then
                    iAsk = MsgBox("确定是否删除会员:" + vbCrLf + strInfo + "?", MsgBoxStyle.YesNoCancel + MsgBoxStyle.ApplicationModal, "惠达销售系统")
                Else
                    iAsk = MsgBoxResult.Yes
                End If
                ' The row is removed from dsHyxxIn whatever DelLocalHyxx returned. If the answer is
                ' No, nothing is deleted and iReturn is left unset.
                If iAsk = MsgBoxResult.Yes Then
                    rlt.iReturn = sSpxxMod.sSpxx.DelLocalHyxx(rowHyxx.CZID)
                    ' Rows.Remove throws if rowHyxx is not in dsHyxxIn.HYXX. The local delete has
                    ' already run by then, and the method returns -1.
                    dsHyxxIn.HYXX.Rows.Remove(rowHyxx)
                ElseIf iAsk = MsgBoxResult.Cancel Then
                    rlt.iReturn = 0
                End If
            Else
                sSpxxMod.sSpxx.DelLocalHyxx(rowHyxx.CZID)
                dsHyxxIn.HYXX.Rows.Remove(rowHyxx)
                rlt.iReturn = 1
            End If
            ' Commits every pending change in dsHyxxIn, not only the removal.
            dsHyxxIn.AcceptChanges()
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            rlt.iReturn = -1
        End Try
        Return rlt
    End Function

    ''' <summary>
    ''' Builds a replacement row that keeps CZID, SCORE, GRADE, USEDCOUNT and USEDSCORE from the
    ''' current row and takes the rest from the arguments. Returns 1 when saved. Returns -1 for an
    ''' empty card or name, a failed insert or an exception. Returns 0 when there is no current row
    ''' or the delete removed nothing.
    ''' </summary>
    Public Function bizHyxxModiRow( _
                ByVal CurrentDataRow As DataRow, _
                ByVal strCard As String, _
                ByVal strUserName As String, _
                ByVal strCardType As String, _
                ByVal strIdCard As String, _
                ByVal strTel As String, _
                ByVal strMemo As String, _
                ByVal dtStartDate As Date, _
                ByVal dtEndDate As Date, _
                ByVal bEnable As Boolean, _
                ByVal strAddress As String) As clsTResult.rltHyxxHyxx
        Dim rlt As New clsTResult.rltHyxxHyxx
        If strCard.Length > 0 And strUserName.Length > 0 Then
            Try
                Dim rowHyxx As dsHyxx.HYXXRow
                If Not IsNothing(CurrentDataRow) Then
                    ' A row that is not an HYXXRow makes DirectCast throw, which ends in -1.
                    rowHyxx = DirectCast(CurrentDataRow, dsHyxx.HYXXRow)
                    Dim dsHyxxNew As New dsHyxx
                    Dim drNew As dsHyxx.HYXXRow
                    drNew = dsHyxxNew.HYXX.NewHYXXRow()
                    drNew.CZY = sUserMod.gVvUserInfo.VV_ID.ToString
                    drNew.CZID = rowHyxx.CZID
                    drNew.CARDTYPE = strCardType
                    drNew.NAME = strUserName
                    drNew.ID = strCard
                    drNew.IDCARD = strIdCard
                    drNew.MOBILE = strTel
                    drNew.MEMOINFO = strMemo
                    drNew.SCORE = rowHyxx.SCORE
                    drNew.STARTDATE = dtStartDate
                    drNew.ENDDATE = dtEndDate
                    drNew.GRADE = rowHyxx.GRADE
                    drNew.USEDCOUNT = rowHyxx.USEDCOUNT
                    drNew.USEDSCORE = rowHyxx.USEDSCORE
                    If Not bEnable Then
                        drNew.USESTATE = False
                    Else
                        drNew.USESTATE = True
                    End If
                    drNew.ADDR = strAddress
                    ' The old record is deleted before the new one is inserted. If the insert then
                    ' fails, the old record is inserted again and -1 is returned. If the delete
                    ' affects no rows, 0 is returned and no insert is tried.
                    If sSpxxMod.sSpxx.DelLocalHyxx(rowHyxx.CZID) > 0 Then
                        If sSpxxMod.sSpxx.InsertHyxx(drNew) > 0 Then
                            rlt.strReturn = "会员:" + strUserName + "信息，保存成功！"
                            rlt.iReturn = 1
                        Else
                            ' rowHyxx is the caller's in-memory row, which this method never
                            ' changes, so the pre-edit values are written back. This insert's
                            ' result is not checked, and the method reports -1 either way.
                            sSpxxMod.sSpxx.InsertHyxx(rowHyxx)
                            rlt.strReturn = "会员:" + strUserName + "信息保存失败,请检查"
                            rlt.iReturn = -1
                        End If
                    Else
                        rlt.iReturn = 0
                    End If
                Else
                    rlt.iReturn = 0
                End If
            Catch ex As Exception
                clsTTrace.TraceError(ex)
                rlt.strReturn = ex.Message
                rlt.iReturn = -1
            End Try
        Else
            rlt.strReturn = "会员卡号和会员名不能为空"
            rlt.iReturn = -1
        End If
        Return rlt
    End Function

    ''' <summary>
    ''' Single quotes are doubled before the text goes into the LIKE pattern. For example, ab'c
    ''' becomes '%ab''c%'. dsHyxxIn is ByVal, so the reassignment below stays local. The caller sees
    ''' results only if GetHyxx fills the same DataSet it was given.
    ''' </summary>
    Public Function bizHyxxQryRow(ByVal strSearch As String, ByVal dsHyxxIn As dsHyxx) As Integer
        Dim strSearchSql As String
        If strSearch.Length > 0 Then
            Dim strSearchSafe As String = Replace(strSearch, "'", "''")
            strSearchSql = " and (Name like '%" & strSearchSafe & "%') or (ID like '%" & strSearchSafe & "%')"
        Else
            strSearchSql = ""
        End If

        Try
            dsHyxxIn.Clear()
            dsHyxxIn = sSpxxMod.sSpxx.GetHyxx(dsHyxxIn, strSearchSql)
            If sSpxxMod.sSpxx.IsNotRowNull(dsHyxxIn) Then
                Return dsHyxxIn.HYXX.Rows.Count
            End If
            Return 0
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Both point amounts are parsed with Decimal.Parse before the Try, so text that is not a
    ''' number throws to the caller. Spending is refused only when it exceeds the old amount. For
    ''' example, 30 against 20 returns 0, while 20 against 20 goes ahead. Only a spending record is
    ''' inserted here.
    ''' </summary>
    Public Function bizHyxxUseJfxx( _
                ByVal dsHyjfIn As dsHyjf, _
                ByVal strHyCardId As String, _
                ByVal strUseJf As String, _
                ByVal strOldUseJf As String, _
                ByVal strXfMemo As String) As clsTResult.rltHyxxHyjf
        Dim rlt As New clsTResult.rltHyxxHyjf
        If Decimal.Parse(strUseJf) > Decimal.Parse(strOldUseJf) Then
            rlt.strReturn = "会员:" + strHyCardId + "积分不足"
            If Not IsTesting Then
                MsgBox("会员:" + strHyCardId + "积分不足,请检查", MsgBoxStyle.Exclamation + MsgBoxStyle.ApplicationModal, "系统提示")
            End If
            rlt.iReturn = 0
            Return rlt
        End If
        Try
            Dim drNew As dsHyjf.HYJFRow
            ' The row is created from dsHyjfIn's table but is not added to it. It is passed to
            ' InsertHyjf detached.
            drNew = dsHyjfIn.HYJF.NewHYJFRow()
            drNew.CZY = sUserMod.gVvUserInfo.VV_ID.ToString
            ' Now() keeps the time of day, unlike the member start and end dates, which use Today.
            drNew.CRDATE = Now()
            drNew.HYID = strHyCardId
            drNew.MEMOINFO = strXfMemo
            drNew.USEDSCORE = Decimal.Parse(strUseJf)
            If sSpxxMod.sSpxx.InsertHyjf(drNew, False) > 0 Then
                rlt.strReturn = "会员:" + strHyCardId + "消费记录保存成功"
                rlt.iReturn = 1
                If Not IsTesting Then
                    MsgBox("会员:" + strHyCardId + "消费记录保存成功", MsgBoxStyle.ApplicationModal + MsgBoxStyle.OkOnly, "系统提示")
                End If
            Else
                rlt.strReturn = "会员:" + strHyCardId + "消费记录保存失败"
                rlt.iReturn = 0
                If Not IsTesting Then
                    MsgBox("会员:" + strHyCardId + "消费记录保存失败", MsgBoxStyle.ApplicationModal + MsgBoxStyle.Critical, "系统提示")
                End If
            End If
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            rlt.strReturn = "会员:" + strHyCardId + "消费记录保存出错:" + ex.Message
            rlt.iReturn = -1
        End Try
        Return rlt
    End Function

    ''' <summary>
    ''' Fills the VV_SUPPLIER node with rows flagged as supplier or producer, using CO_NAME as both
    ''' key and text. If that node is missing, Nodes() returns Nothing and the method returns -1.
    ''' Otherwise it returns the number of rows loaded.
    ''' </summary>
    Private Function bizFriendGetCoList(ByRef tvVVInfo As Windows.Forms.TreeView) As Integer
        Dim dsVVInfo As dsVVInfo
        Dim rowVVInfo As dsVVInfo.VVINFORow
        Try
            dsVVInfo = New dsVVInfo
            dsVVInfo = sSpxxMod.sSpxx.GetVVInfo(dsVVInfo, "and (IS_SUPPLIER=1 or IS_PRODUCER=1)")
            tvVVInfo.Nodes("VV_SUPPLIER").Nodes.Clear()
            For Each rowVVInfo In dsVVInfo.VVINFO.Rows
                tvVVInfo.Nodes("VV_SUPPLIER").Nodes.Add(rowVVInfo.CO_NAME, rowVVInfo.CO_NAME)
            Next
            tvVVInfo.Nodes("VV_SUPPLIER").ExpandAll()
            Return dsVVInfo.VVINFO.Rows.Count
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Uses the exact complement of the supplier filter, so every VVINFO row that GetVVInfo returns
    ''' falls into one of the two lists. The node key is VV_ID as text and the label is VV_NAME.
    ''' </summary>
    Private Function bizFriendGetFriendList(ByRef tvVVInfo As Windows.Forms.TreeView) As Integer
        Dim dsVVInfo As dsVVInfo
        Dim rowVVInfo As dsVVInfo.VVINFORow
        Try
            dsVVInfo = New dsVVInfo
            dsVVInfo = sSpxxMod.sSpxx.GetVVInfo(dsVVInfo, "and (not(IS_SUPPLIER=1 or IS_PRODUCER=1))")
            tvVVInfo.Nodes("VV_FRIEND").Nodes.Clear()
            For Each rowVVInfo In dsVVInfo.VVINFO.Rows
                tvVVInfo.Nodes("VV_FRIEND").Nodes.Add(rowVVInfo.VV_ID.ToString, rowVVInfo.VV_NAME)
            Next
            tvVVInfo.Nodes("VV_FRIEND").ExpandAll()
            Return dsVVInfo.VVINFO.Rows.Count
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' A node name other than the two group names, including an empty one, loads VVINFO with no
    ''' extra filter. The result is 1 or 0 depending on whether rows came back, not a row count.
    ''' </summary>
    Public Function bizFriendGetDsVVInfoByNodeName(ByVal strNodeName As String, ByRef dsVVInfoIn As dsVVInfo) As Integer
        Try
            If strNodeName = "VV_SUPPLIER" Then
                dsVVInfoIn = sSpxxMod.sSpxx.GetVVInfo(dsVVInfoIn, " and (IS_SUPPLIER=1 or IS_PRODUCER=1)")
            ElseIf strNodeName = "VV_FRIEND" Then
                dsVVInfoIn = sSpxxMod.sSpxx.GetVVInfo(dsVVInfoIn, " and (not(IS_SUPPLIER=1 or IS_PRODUCER=1))")
            Else
                dsVVInfoIn = sSpxxMod.sSpxx.GetVVInfo(dsVVInfoIn, "")
            End If
            If sSpxxMod.sSpxx.IsNotRowNull(dsVVInfoIn) Then
                Return 1
            End If
            Return 0
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Only selecting one of the two group nodes reloads its children. Any other node, or no
    ''' selection, returns 0.
    ''' </summary>
    Public Function bizFriendGetListToNodeChild(ByRef tvVVInfo As Windows.Forms.TreeView) As Integer
        Try
            Dim strNodename As String
            strNodename = clsTTree.GetTreeViewSelectedNodeName(tvVVInfo)
            If strNodename.Length > 0 Then
                Try
                    If strNodename = "VV_SUPPLIER" Then
                        Return bizFriendGetCoList(tvVVInfo)
                    ElseIf strNodename = "VV_FRIEND" Then
                        Return bizFriendGetFriendList(tvVVInfo)
                    End If
                    Return 0
                Catch ex As Exception
                    clsTTrace.TraceError(ex)
                    Return -1
                End Try
            End If
            Return 0
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' An empty keyword lists up to 100 VVCOINFO rows unfiltered. Otherwise the keyword, with its
    ''' quotes doubled, is matched against CO_NAME, CO_BUSI and CO_ADDR. The table name passed to
    ''' GetVVUserLimitInfo must match the one read back from Tables().
    ''' </summary>
    Public Function bizFriendSearchVVCoInfo(ByRef dsVVCo As DataSet, _
                                            ByVal strCoKeyWord As String) As Integer
        Dim strSqlSearch As String = ""
        Dim strSqlSearchHead As String = ""
        If strCoKeyWord.Length = 0 Then
            strSqlSearchHead = "select top 100 CO_NAME as 商家名称,VV_ID as 联系人 from VVCOINFO "
        Else
            Dim strKeyWordSafe As String = Replace(strCoKeyWord, "'", "''")
            strSqlSearchHead = "select top 100 CO_NAME as 商家名称,VV_ID as 联系人 from VVCOINFO where (CO_NAME like '%" & strKeyWordSafe & "%') or (CO_BUSI like '%" & strKeyWordSafe & "%') or (CO_ADDR like '%" & strKeyWordSafe & "%')"
        End If
        Try
            dsVVCo.Clear()
            dsVVCo = sUserMod.sVVUser.GetVVUserLimitInfo(dsVVCo, strSqlSearchHead, "VVCOINFO")
            If sSpxxMod.sSpxx.IsNotNull(dsVVCo) Then
                Return dsVVCo.Tables("VVCOINFO").Rows.Count
            Else
                If Not IsTesting Then
                    MsgBox("没有符合条件的查询结果", MsgBoxStyle.Information, "惠达网络")
                End If
                Return 0
            End If
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' A keyword that parses as a Long also matches VV_ID exactly, through the parsed value rather
    ''' than the raw text. For example, " 007" searches VV_ID=7 or names containing " 007", while
    ''' "ab" searches names only.
    ''' </summary>
    Public Function bizFriendSearchVVUser(ByRef dsVVUserIn As DataSet, _
                                          ByVal strUserKeyWord As String) As Integer
        Dim strSqlSearch As String = ""
        Dim strSqlSearchHead As String = ""
        Dim strKeyWordSafe As String = Replace(strUserKeyWord, "'", "''")
        Dim lUserId As Long
        If Long.TryParse(strUserKeyWord, lUserId) Then
            strSqlSearch = "select top 100 VV_ID as 帐号,VV_NAME as 昵称 from VVUSERS where (VV_ID=" & lUserId.ToString & ") or (VV_NAME like '%" & strKeyWordSafe & "%')"
        Else
            strSqlSearch = "select top 100 VV_ID as 帐号,VV_NAME as 昵称 from VVUSERS where (VV_NAME like '%" & strKeyWordSafe & "%')"
        End If
        Try
            dsVVUserIn.Clear()
            ' The result has at most 100 rows. When IsNotNull rejects it, the user sees a
            ' no-results message outside testing and the method returns 0.
            dsVVUserIn = sUserMod.sVVUser.GetVVUserLimitInfo(dsVVUserIn, strSqlSearch, "VVUSERS")
            If sSpxxMod.sSpxx.IsNotNull(dsVVUserIn) Then
                Return dsVVUserIn.Tables("VVUSERS").Rows.Count
            Else
                If Not IsTesting Then
                    MsgBox("没有符合条件的查询结果", MsgBoxStyle.Information, "惠达网络")
                End If
                Return 0
            End If
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            Return -1
        End Try
    End Function

End Class
