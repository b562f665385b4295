' Sends product records between users by DMail and manages purchase-receipt data behind the
' purchase forms. Sending copies the checked rows of a product grid into a fresh dsSpxx and mails
' it to each comma-separated recipient through sUserMod.sVVUser. Listing, deleting and downloading
' work on a dsDmail set shown in a grid, where the checkbox column colSelect marks the chosen
' mails. Downloading handles each chosen mail by its DTYPE, writes product or stock-in data
' locally through sSpxxMod.sSpxx, and then removes the mail. The purchase methods save a purchase
' row with its 进货单 header, compute footer totals, search products locally with a remote fallback,
' and reverse stock when a row is removed. Most message boxes are skipped when IsTesting is True,
' so in tests the returned codes and strings carry the outcome.
Imports PCLASS_B001.pub
Imports PCLASS_C001.pub
Imports libSpxx
Imports libUser
Imports System.Data
Imports System.Drawing
Imports System.Windows.Forms

Partial Public Class clsTBizSpxx

#Region " DMail发送商品信息 "

    ''' <summary>
    ''' Returns iReturn -1 with a reason when there is no recipient or no product rows. Otherwise
    ''' iReturn counts the successful sends and strReturn ends as a summary. Prices are copied only
    ''' when bSendPrice is True; otherwise both preset prices are sent as 0. Example: strVVUserTo
    ''' "a,,b" splits into a, an empty entry and b. The empty entry is skipped, and if a succeeds
    ''' while b fails, iReturn is 1 and the message lists both outcomes.
    ''' </summary>
    Public Function bizDMailSendSpxxToVVUser(ByVal strVVUserTo As String, ByVal dgSpxxIn As System.Windows.Forms.DataGridView, ByVal dsSpxxIn As libSpxx.dsSpxx, ByVal bSendPrice As Boolean, ByVal strSendMemo As String) As clsTResult.rltDmailSpxx
        Dim result As New clsTResult.rltDmailSpxx
        result.iReturn = 0

        '校验要接收VVUser相关信息
        If strVVUserTo.Trim().Length = 0 Then
            If IsTesting = False Then
                MsgBox("请设置接受VV号", MsgBoxStyle.Information, "示例商城")
            End If

            result.strReturn = "请设置接受VV号"
            result.iReturn = -1

            Return result
        End If

        '校验发送的商品数据
        If Me.sSpxxMod.sSpxx.IsNotRowNull(dsSpxxIn) = False Then
            result.strReturn = "商品信息记录为空"
            result.iReturn = -1
            Return result
        End If

        Try
            If dsSpxxIn.商品信息.Count < 1 Then
                If IsTesting = False Then
                    MsgBox("没有商品数据,请查询", MsgBoxStyle.Information, "示例商城")
                End If
                result.strReturn = "没有商品数据,请查询"
                result.iReturn = -1
                Return result
            End If

            Dim cell As DataGridViewCell
            Dim row As libSpxx.dsSpxx.商品信息Row
            Dim rowView As DataRow
            Dim strMsg As String

            ' A separate dataset holds only the checked rows, so the unchecked rows in dsSpxxIn
            ' are never sent.
            Dim dsSpxx As New libSpxx.dsSpxx    '声明承载发送的商品信息数据集

            For iRow As Integer = 0 To dgSpxxIn.RowCount - 1
                cell = dgSpxxIn.Rows(iRow).Cells("colSelect")
                ' Only rows whose colSelect value text is exactly "True" are copied, and a cell
                ' whose value is Nothing is skipped. The committed Value is read here, while the
                ' delete and download methods read EditedFormattedValue.
                If IsNothing(cell.Value) = False Then
                    If cell.Value.ToString() = "True" Then

                        '将主表的行添加到声明的强类型数据集
                        row = dsSpxx.商品信息.New商品信息Row
                        ' The grid row is read through its bound DataRowView, so the grid must be
                        ' bound to a DataTable that has these column names.
                        rowView = TryCast(dgSpxxIn.Rows(iRow).DataBoundItem(), DataRowView).Row

                        ' 操作ID is always copied. Each other field is copied only when it is not
                        ' DBNull; otherwise the new typed row keeps its default.
                        row.操作ID = CStr(rowView.Item("操作ID"))
                        If rowView.IsNull("规格型号") = Not True Then
                            row.规格型号 = CStr(rowView.Item("规格型号"))
                        End If
                        If rowView.IsNull("商品单位") = Not True Then
                            row.商品单位 = CStr(rowView.Item("商品单位"))
                        End If
                        If rowView.IsNull("商品简码") = Not True Then
                            row.商品简码 = CStr(rowView.Item("商品简码"))
                        End If
                        If rowView.IsNull("商品名称") = Not True Then
                            row.商品名称 = CStr(rowView.Item("商品名称"))
                        End If
                        If rowView.IsNull("商品条码") = Not True Then
                            row.商品条码 = CStr(rowView.Item("商品条码"))
                        End If
                        If rowView.IsNull("商品颜色") = Not True Then
                            row.商品颜色 = CStr(rowView.Item("商品颜色"))
                        End If
                        If rowView.IsNull("生产厂商") = Not True Then
                            row.生产厂商 = CStr(rowView.Item("生产厂商"))
                        End If
                        If rowView.IsNull("是否不积分") = Not True Then
                            row.是否不积分 = CBool(rowView.Item("是否不积分"))
                        End If
                        If rowView.IsNull("所属类别") = Not True Then
                            row.所属类别 = CStr(rowView.Item("所属类别"))
                        End If
                        If bSendPrice = False Then
                            row.预设售价 = 0
                            row.预设进价 = 0
                        Else
                            If rowView.IsNull("预设售价") = Not True Then
                                row.预设售价 = CDec(rowView.Item("预设售价"))
                            End If
                            If rowView.IsNull("预设进价") = Not True Then
                                row.预设进价 = CDec(rowView.Item("预设进价"))
                            End If
                        End If

                        dsSpxx.商品信息.Add商品信息Row(row)
                    End If
                End If
            Next

            If dsSpxx.商品信息.Count > 0 Then

                '执行发送操作
                Dim strArryVv() As String = strVVUserTo.Split(",".ToCharArray())
                strMsg = ""
                result.iReturn = 0

                For Each strVVUser As String In strArryVv
                    If strVVUser.Length > 0 Then

                        ' A send counts only when SendDMail returns a positive value, and only
                        ' then is a spend record written for the sender through
                        ' AddSpends_DMailSpxx.
                        If Me.sUserMod.sVVUser.SendDMail(Me.sUserMod.gVvUserInfo.VV_ID.ToString(), strVVUser, dsSpxx, libUser.clsTVVReg.DMailType.SpxxData, strSendMemo) > 0 Then
                            '记录一个流水数据
                            Me.sUserMod.sVVUser.AddSpends_DMailSpxx(Me.sUserMod.gVvUserInfo.VV_ID.ToString(), strVVUser)

                            strMsg = strMsg & "成功发送:" & strVVUser & vbCrLf
                            ' strReturn is overwritten for each recipient and then replaced by the
                            ' completion text, so per-recipient detail survives only in strMsg.
                            result.strReturn = "商品信息发送成功到:" & strVVUser
                            result.iReturn = result.iReturn + 1

                        Else
                            strMsg = strMsg & "发送失败:" & strVVUser & vbCrLf
                            result.strReturn = "商品信息发送失败:" & strVVUser
                        End If

                    End If
                Next

                If IsTesting = False Then
                    MsgBox(strMsg, MsgBoxStyle.Information, "示例商城")
                End If
                result.strReturn = "商品信息发送完成"
            Else
                If IsTesting = False Then
                    MsgBox("请选择商品数据!", MsgBoxStyle.Information, "示例商城")
                End If

                result.strReturn = "请选择商品数据"
                ' Having no checked row gives iReturn 0, which differs from the -1 used for
                ' missing input.
                result.iReturn = 0

                Return result
            End If

        Catch ex As Exception
            clsTTrace.TraceError(ex)
            If IsTesting = False Then
                MsgBox("出错了:" & ex.Message, MsgBoxStyle.Information, "示例商城")
            End If
            result.strReturn = "出错了:" & ex.Message
        End Try

        Return result
    End Function

    '查询DMail列表
    Public Function bizDMailDoDmailList(ByVal dsDmailIn As libUser.dsDmail, ByVal iType As libUser.clsTVVReg.DMailType, ByVal dgSpxx As System.Windows.Forms.DataGridView) As Integer
        ' Loads the current user's mails of type iType into dsDmailIn and prepares the grid's
        ' checkbox column. Returns 1 when mails were found, 0 when there are none, and -1 on an
        ' exception.
        Try
            dsDmailIn = Me.sUserMod.sVVUser.GetDMail(dsDmailIn, Me.sUserMod.gVvUserInfo.VV_ID.ToString(), iType)

            ' The checkbox column is created only once, and later calls reuse it.
            If dgSpxx.Columns.Contains("colSelect") = False Then
                Dim colSelect As New DataGridViewCheckBoxColumn
                colSelect.Name = "colSelect"
                colSelect.HeaderText = "Select"
                dgSpxx.Columns.Add(colSelect)
            End If

            ' IsSelected is added as an unbound Boolean column so the checkbox has a field to bind
            ' to. DataPropertyName is set only in the same call that adds this column.
            If dsDmailIn.DMAIL.Columns.Contains("IsSelected") = False Then
                Dim col As New DataColumn("IsSelected", Type.GetType("System.Boolean"))
                dsDmailIn.DMAIL.Columns.Add(col)
                dgSpxx.Columns("colSelect").DataPropertyName = "IsSelected"
            End If

            If Me.sSpxxMod.sSpxx.IsNotRowNull(dsDmailIn) Then
                Return 1
            Else
                Return 0
            End If
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            Return -1
        End Try
    End Function

    '删除选中的DMail
    Public Function bizDMailDoDmailDelete(ByVal dsDmailIn As libUser.dsDmail, ByVal dgSpxx As System.Windows.Forms.DataGridView, ByVal lblHelp As System.Windows.Forms.ToolStripStatusLabel) As Integer
        ' Deletes each checked mail by its CZID and returns the sum of the DelDMail results.
        ' Returns 0 when the set is empty, and -1 when the user declines or an exception occurs.
        Try
            If dsDmailIn.DMAIL.Count < 1 Then
                If IsTesting = False Then
                    MsgBox("没有要删除的数据,请查询", MsgBoxStyle.Information, "示例商城")
                End If
                lblHelp.Text = "没有要删除的数据,请查询"
                Return 0
            End If

            If dsDmailIn.DMAIL.Count > 0 Then
                ' Starts as Yes so that, under IsTesting, the deletion goes ahead without a
                ' prompt.
                Dim msgrlt As MsgBoxResult = MsgBoxResult.Yes
                If IsTesting = False Then
                    msgrlt = MsgBox("确定要删除所选中的所有数据?", MsgBoxStyle.YesNo, "示例商城")
                End If

                If msgrlt = MsgBoxResult.Yes Then
                    Dim iCount As Integer = 0
                    Dim cell As DataGridViewCheckBoxCell
                    Dim rowView As DataRow
                    Dim strCzid As String

                    For iRow As Integer = 0 To dgSpxx.RowCount - 1
                        cell = CType(dgSpxx.Rows(iRow).Cells("colSelect"), DataGridViewCheckBoxCell)
                        If IsNothing(cell.FormattedValue) = False Then
                            ' EditedFormattedValue includes a checkbox the user has clicked but
                            ' not yet committed, so the row being edited is counted too.
                            If CBool(cell.EditedFormattedValue) Then
                                rowView = TryCast(dgSpxx.Rows(iRow).DataBoundItem, DataRowView).Row
                                strCzid = CStr(rowView.Item("CZID"))
                                iCount = iCount + Me.sUserMod.sVVUser.DelDMail(strCzid)
                            End If
                        End If
                    Next

                    Return iCount
                End If

                Return -1
            End If

            Return -1

        Catch ex As Exception
            clsTTrace.TraceError(ex)
            If IsTesting = False Then
                MsgBox("出错了:" & ex.Message, MsgBoxStyle.Information, "示例商城")
            End If
            lblHelp.Text = "出错了:" & ex.Message
            Return -1
        End Try
    End Function

    '下载选中的DMail数据
    Public Function bizDMailDoDmailDownload(ByVal dsDmailIn As libUser.dsDmail, ByVal dgSpxx As System.Windows.Forms.DataGridView, ByVal lblHelp As System.Windows.Forms.ToolStripStatusLabel) As Integer
        ' Imports every checked mail and returns the number of product rows stored plus the number
        ' of stock-in mails stored. Returns -1 when nothing was stored or on failure.
        Dim iSpxxCount As Integer = 0
        Dim iJhxxCount As Integer = 0

        Try
            If dsDmailIn.DMAIL.Count < 1 Then
                If IsTesting = False Then
                    MsgBox("没有要下载的商品数据,请查询", MsgBoxStyle.Information, "示例商城")
                End If
                lblHelp.Text = "没有要下载的商品数据,请查询"
                Return -1
            End If

            If dsDmailIn.DMAIL.Count > 0 Then
                ' dsSpxs is replaced by the content of each SpxsData mail, while the same dsSpcg
                ' instance is passed to every InsertJhxxFromSpxs call in the loop.
                Dim dsLocalSpxx As New libSpxx.dsSpxx
                Dim dsSpxs As New libSpxx.dsSpxs
                Dim dsSpcg As New libSpxx.dsSpcg
                Dim dsSpxx As libSpxx.dsSpxx
                Dim cell As DataGridViewCheckBoxCell
                Dim iType As libUser.clsTVVReg.DMailType
                Dim rowDmail As libUser.dsDmail.DMAILRow
                Dim strCzid As String
                Dim sqls As ArrayList

                For iRow As Integer = 0 To dgSpxx.RowCount - 1
                    cell = CType(dgSpxx.Rows(iRow).Cells("colSelect"), DataGridViewCheckBoxCell)
                    If IsNothing(cell) = False Then
                        If CBool(cell.EditedFormattedValue) Then
                            rowDmail = CType(TryCast(dgSpxx.Rows(iRow).DataBoundItem, DataRowView).Row, libUser.dsDmail.DMAILRow)
                            strCzid = CStr(rowDmail.Item("CZID"))
                            iType = CType(rowDmail.Item("DTYPE"), libUser.clsTVVReg.DMailType)

                            ' For product mails, a received row is inserted only when
                            ' IsExistLocalSpxxFindByCzid reports its 操作ID as absent, so repeated
                            ' downloads do not duplicate products. Example: a mail with 3 rows, 1
                            ' of them already present, gives 2 insert statements, and iSpxxCount
                            ' grows by what ExecuteSqls returns for them.
                            If iType = libUser.clsTVVReg.DMailType.SpxxData Then
                                dsSpxx = CType(Me.sUserMod.sVVUser.GetDMailContent(strCzid), libSpxx.dsSpxx)

                                sqls = New ArrayList
                                For Each rowSpxx As libSpxx.dsSpxx.商品信息Row In dsSpxx.商品信息.Rows
                                    If Me.sSpxxMod.sSpxx.IsExistLocalSpxxFindByCzid(dsLocalSpxx, rowSpxx.操作ID) = False Then
                                        sqls.Add(Me.sSpxxMod.sSpxx.GetInsertSpxxSql(rowSpxx))
                                    End If
                                Next

                                iSpxxCount = iSpxxCount + Me.sSpxxMod.sSpxx.ExecuteSqls(sqls)
                                ' UpdateSpxxDefault runs after every product mail, even when no
                                ' insert was needed.
                                Me.sSpxxMod.sSpxx.UpdateSpxxDefault()
                            ElseIf iType = libUser.clsTVVReg.DMailType.SpxsData Then
                                dsSpxs = CType(Me.sUserMod.sVVUser.GetDMailContent(strCzid), libSpxx.dsSpxs)
                                ' Stock-in mails are counted once per mail for which
                                ' InsertJhxxFromSpxs reports a positive result, not once per row.
                                If Me.sSpxxMod.sSpxx.InsertJhxxFromSpxs(dsSpxs, dsSpcg, Me.sUserMod.gVvUserInfo.VV_ID) > 0 Then
                                    iJhxxCount = iJhxxCount + 1
                                End If
                            Else
                                If IsTesting = False Then
                                    MsgBox("当前数据类型不支持,请下载最新版本", MsgBoxStyle.Exclamation, "示例商城")
                                End If
                            End If

                            ' The mail is deleted after processing whatever its type, including
                            ' unsupported types and failed inserts, so it cannot be downloaded
                            ' again.
                            Me.sUserMod.sVVUser.DelDMail(strCzid)
                        End If
                    End If
                Next

                Dim strMsg As String = ""
                If iSpxxCount > 0 Then
                    ' A spend record is written separately for each kind of data received, using
                    ' that kind's count.
                    Me.sUserMod.sVVUser.AddSpends_DMailGetSpxxAny(Me.sUserMod.gVvUserInfo.VV_ID.ToString(), iSpxxCount)
                    strMsg = "已成功接收商品信息共" & iSpxxCount.ToString() & "条" & vbCrLf
                End If
                If iJhxxCount > 0 Then
                    Me.sUserMod.sVVUser.AddSpends_DMailGetSpxxAny(Me.sUserMod.gVvUserInfo.VV_ID.ToString(), iJhxxCount)
                    strMsg = strMsg & "已成功接收进货信息共" & iJhxxCount.ToString() & "条" & vbCrLf
                End If

                ' When neither count is positive the method returns -1, even though the processed
                ' mails have already been deleted.
                If iSpxxCount > 0 Or iJhxxCount > 0 Then
                    If IsTesting = False Then
                        MsgBox(strMsg, MsgBoxStyle.Information, "示例商城")
                    End If
                Else
                    If IsTesting = False Then
                        MsgBox("没有成功下载数据", MsgBoxStyle.Information, "示例商城")
                    End If
                    Return -1
                End If
            Else
                Return -1
            End If

        Catch ex As Exception
            clsTTrace.TraceError(ex)
            If IsTesting = False Then
                MsgBox("出错了:" & ex.Message, MsgBoxStyle.Information, "示例商城")
            End If
            lblHelp.Text = "出错了:" & ex.Message
            Return -1
        End Try

        Return iSpxxCount + iJhxxCount
    End Function

#End Region

#Region " 商品调拨信息模块 "

    ''' <summary>
    ''' Fills rltIn with footer totals for the VW_SPXX_SPCG view and returns the same object. RowSum
    ''' comes from NewRow only to hold typed values and is never added to the table. Example: rows
    ''' with 参考进价 10 and 20 and 数量 3 and 1 give a count of 2, a 数量 sum of 4, and an average price of
    ''' 15 as strMoneySum. The computed 应付金额 sums to 3×10 + 1×20 = 50, which becomes strSumPrice.
    ''' </summary>
    Private Function spcgShowSaveGridFootData(ByVal dsVwSpcgIn As dsVwSpcg, ByRef rltIn As clsTResult.rltSpcgSpcg) As clsTResult.rltSpcgSpcg
        If Me.sSpxxMod.sSpxx.IsNotRowNull(dsVwSpcgIn) = False Then
            Return rltIn
        End If

        Try

            Dim RowSum As DataRow = dsVwSpcgIn.Tables("VW_SPXX_SPCG").NewRow
            RowSum("商品条码") = "合计:"
            RowSum("操作ID") = ""
            RowSum("商品名称") = dsVwSpcgIn.Tables("VW_SPXX_SPCG").Compute("count(商品条码)", "")
            RowSum("参考进价") = dsVwSpcgIn.Tables("VW_SPXX_SPCG").Compute("avg(参考进价)", "")
            RowSum("数量") = dsVwSpcgIn.Tables("VW_SPXX_SPCG").Compute("sum(数量)", "")
            RowSum("上次进价") = dsVwSpcgIn.Tables("VW_SPXX_SPCG").Compute("avg(上次进价)", "")

            ' 应付金额 is added as the expression column 参考进价*数量 only when it is absent, so repeated
            ' calls on the same dataset do not add it twice.
            If dsVwSpcgIn.Tables("VW_SPXX_SPCG").Columns.Contains("应付金额") = Not True Then
                Dim col As New DataColumn("应付金额", Type.GetType("System.Decimal"), "参考进价*数量")
                dsVwSpcgIn.Tables("VW_SPXX_SPCG").Columns.Add(col)
            End If

            RowSum("应付金额") = dsVwSpcgIn.Tables("VW_SPXX_SPCG").Compute("sum(应付金额)", "")

            rltIn.strRowCount = "共" & CStr(RowSum("商品名称")) & "条"
            rltIn.strRowSum = CStr(RowSum("数量")) & ""
            rltIn.strMoneySum = CStr(Math.Round(CDec(RowSum("参考进价")), 2)) & ""
            rltIn.strSumPrice = CStr(RowSum("应付金额"))

        Catch ex As Exception
            clsTTrace.TraceError(ex)
            ' This message box appears even when IsTesting is True. rltIn is still returned with
            ' whatever fields were set before the error.
            MsgBox("出错了,错误码:20001:" + ex.Message)
        End Try

        Return rltIn
    End Function

    '保存采购进货单据数据
    Public Function bizCgjhAddRowData(ByVal strJhdId As String, _
                                      ByVal strProvide As String, _
                                      ByVal strJhDate As String, _
                                      ByVal strRegion As String, _
                                      ByVal dsSpxxIn As libSpxx.dsSpxx, _
                                      ByVal dsSpcgIn As libSpxx.dsSpcg, _
                                      ByRef dsVwSpcgIn As libSpxx.dsVwSpcg, _
                                      ByVal spcgType As PCLASS_B001.pub.EnumKcbdType) As clsTResult.rltSpcgSpcg
        ' Saves the first 商品采购 row of dsSpcgIn, merges its view row into dsVwSpcgIn, and rewrites
        ' the 进货单 header strJhdId with the refreshed totals. iReturn is the result of InsertJhd;
        ' it is 0 when there is no purchase row or the insert fails, and -1 on an exception.
        Dim rlt As New clsTResult.rltSpcgSpcg
        Try
            If Me.sSpxxMod.sSpxx.IsNotRowNull(dsSpcgIn) Then
                Dim cgRow As libSpxx.dsSpcg.商品采购Row = dsSpcgIn.商品采购(0)

                '删除已经存在相关商品采购数据,以便可以多次确定
                Me.sSpxxMod.sSpxx.DeleteLocalSpcgBySpCzid(cgRow.商品操作ID)

                ' Deleting by 商品操作ID first means that confirming the same product again replaces
                ' its earlier purchase row instead of adding a second one.
                If Me.sSpxxMod.sSpxx.InsertLocalSpcgByRow(cgRow) > 0 Then

                    '取当前的记录到dsVwSpcgIn里
                    Dim strCgCzid As String = cgRow.操作ID
                    Dim dsVwSpcg As New libSpxx.dsVwSpcg
                    dsVwSpcg = Me.sSpxxMod.sSpxx.GetLocalVwSpcgByCzid(dsVwSpcg, strCgCzid)
                    ' Merging into the ByRef dataset keeps the rows the caller already had and
                    ' adds or updates the rows for this purchase 操作ID.
                    dsVwSpcgIn.Merge(dsVwSpcg)
                    dsVwSpcg = Nothing

                    '显示数据行
                    spcgShowSaveGridFootData(dsVwSpcgIn, rlt)

                    '删除面板上记录的单头,重新插入
                    Me.sSpxxMod.sSpxx.DelJhd(strJhdId)

                    '将进货单单头插入数据库保存
                    Dim dsJhd As New libSpxx.dsJhd
                    Dim rowJhd As libSpxx.dsJhd.进货单Row
                    ' The header is deleted and inserted again on every save, so its amounts
                    ' follow the current footer total.
                    rowJhd = dsJhd.进货单.New进货单Row

                    rowJhd.操作ID = strJhdId
                    rowJhd.供货商操作ID = strProvide
                    ' strJhDate must be parseable by DateTime.Parse under the current culture;
                    ' otherwise the exception path sets iReturn to -1.
                    rowJhd.进货日期 = CStr(DateTime.Parse(strJhDate))
                    rowJhd.经办人ID = CInt(Me.sUserMod.gVvUserInfo.VV_ID)
                    rowJhd.原始单据号 = strRegion
                    rowJhd.操作员 = CStr(Me.sUserMod.gVvUserInfo.VV_ID)
                    rowJhd.操作时间 = Now
                    rowJhd.删除标志 = 0
                    ' Both the paid and payable amounts take the footer's 应付金额 sum. That sum
                    ' covers every row merged into the view, so it totals the whole slip, not only
                    ' the new row.
                    rowJhd.实付金额 = CDbl(rlt.strSumPrice)
                    rowJhd.应付金额 = CDbl(rlt.strSumPrice)

                    rlt.iReturn = Me.sSpxxMod.sSpxx.InsertJhd(rowJhd)

                Else
                    MsgBox("很抱歉,保存失败", MsgBoxStyle.OkOnly, "提示")
                    rlt.iReturn = 0
                End If
            Else
                rlt.iReturn = 0
            End If
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            rlt.iReturn = -1
        End Try

        Return rlt
    End Function


    '获取商品按关键字搜索
    Public Function bizCgjhGetSpxxListByKeySearch(ByVal dsSpxxIn As libSpxx.dsSpxx, _
                                                  ByVal dgSpxxIn As System.Windows.Forms.DataGridView, _
                                                  ByVal TreeViewIn As System.Windows.Forms.TreeView, _
                                                  ByVal strSearch As String) As Boolean

        ' A non-empty search term queries local products, while an empty one falls back to the
        ' category selected in TreeViewIn.
        If Not String.IsNullOrEmpty(strSearch) Then
            strSearch = strSearch.Trim()

            ' Single quotes are doubled so the term stays a single literal inside the filter text.
            Dim strSafeSearch As String = strSearch.Replace("'", "''")
            Dim strWhere As String = " (商品简码 like '%" & strSafeSearch & "%') "
            ' The name is matched against the output of sEncry.EncryptString for the
            ' untrimmed-quote term. 商品简码 uses a substring match and 商品条码 an exact match on the
            ' plain term.
            strWhere = strWhere & " or (商品名称 like '%" & Me.sEncry.EncryptString(strSearch).Replace("'", "''") & "%') "
            strWhere = strWhere & " or (商品条码 = '" & strSafeSearch & "') "

            ' dsSpxxIn is passed ByVal, so the new dataset is reached only through the grid
            ' binding, and the caller's variable still refers to its old dataset.
            dsSpxxIn = New libSpxx.dsSpxx()
            ' At most 500 local rows are returned.
            dsSpxxIn = Me.sSpxxMod.sSpxx.GetLocalSpxxTopN(dsSpxxIn, strWhere, 500)

            dgSpxxIn.DataSource = dsSpxxIn
            dgSpxxIn.DataMember = "商品信息"
            If Me.sSpxxMod.sSpxx.IsNotRowNull(dsSpxxIn) Then
                Return True
            Else
                If dsSpxxIn.商品信息.Rows.Count = 0 Then
                    ' With no local hit, a remote download is attempted. True means
                    ' bizSpxxGetRemoteSpxxToLocal reported an iReturn of at least 1, and the grid
                    ' is not rebound to the downloaded rows here.
                    Me.sSpxxMod.sSpxx.GetDbSqlForSpxxCount(dsSpxxIn, strSearch)

                    Dim rltSpxxDld As New clsTResult.rltSpxxDownload
                    rltSpxxDld = Me.bizSpxxGetRemoteSpxxToLocal(strSearch)

                    If rltSpxxDld.iReturn < 1 Then
                        Return False
                    Else
                        Return True
                    End If
                Else
                    Return False
                End If

            End If
        Else
            If bizCgjhGetSpxxByTreeNode(TreeViewIn, dsSpxxIn, dgSpxxIn) > 0 Then
                Return True
            Else
                Return False
            End If
        End If

    End Function

    '通过商品分类取得商品数据
    Public Function bizCgjhGetSpxxByTreeNode(ByVal TreeViewIn As System.Windows.Forms.TreeView, _
                                             ByVal dsSpxxIn As libSpxx.dsSpxx, _
                                             ByVal dgSpxxIn As System.Windows.Forms.DataGridView) As Integer
        ' Returns 1 when the selected category yields rows, 0 when no node is selected or no rows
        ' match, and -1 on an exception. The category text comes from
        ' clsTTree.GetTreeViewSelectedNodeText, and bizSpxxGetSpxxFilterByTreeNode fills the fresh
        ' dataset that is bound to the grid.
        Try
            Dim strSpType As String

            If IsNothing(TreeViewIn.SelectedNode) = Not True Then
                dsSpxxIn = New libSpxx.dsSpxx()
                strSpType = libSpxx.clsTTree.GetTreeViewSelectedNodeText(TreeViewIn)
                bizSpxxGetSpxxFilterByTreeNode(strSpType, dsSpxxIn)

                dgSpxxIn.DataSource = dsSpxxIn
                dgSpxxIn.DataMember = "商品信息"
                If Me.sSpxxMod.sSpxx.IsNotRowNull(dsSpxxIn) = True Then
                    Return 1
                Else
                    Return 0
                End If
            Else
                If IsTesting = False Then
                    MsgBox("请选择商品类别")
                End If
                Return 0
            End If
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            Return -1
        End Try
    End Function

    '从未入库商品信息中删除一行采购数据
    Public Function bizCgjhDeleteSpcgRow(ByVal rowSpcgIn As libSpxx.dsVwSpcg.VW_SPXX_SPCGRow, ByVal dsSpcgIn As libSpxx.dsVwSpcg) As Integer
        ' After the user confirms, removes a pending purchase row by first reversing its stock.
        ' AddKcsl receives the 采购入库 type with the negated quantity; for example, 数量 5 at 参考进价 12
        ' is booked as -5 at 12.
        Try
            If IsNothing(rowSpcgIn) = Not True Then
                Dim strSpName As String = rowSpcgIn.商品名称
                Dim msgrlt As MsgBoxResult = MsgBoxResult.Yes
                If IsTesting = False Then
                    msgrlt = MsgBox("确认删除入库商品:" & strSpName & "?", MsgBoxStyle.YesNo, "示例商城销售系统")
                End If

                If msgrlt = MsgBoxResult.Yes Then
                    Dim iResult As Integer
                    iResult = Me.sSpxxMod.sSpxx.AddKcsl(PCLASS_B001.pub.EnumKcbdType.采购入库, _
                                              CStr(rowSpcgIn.VV_ID), _
                                              rowSpcgIn.商品操作ID, _
                                              rowSpcgIn.数量 * -1, _
                                              rowSpcgIn.参考进价)
                    ' Only when the stock change succeeds is the stored purchase row passed to
                    ' UnDeleteLocalSpcgByCgCzidAndSpCzid and removed from the view, so a failed
                    ' reversal leaves both in place.
                    If iResult > 0 Then
                        Me.sSpxxMod.sSpxx.UnDeleteLocalSpcgByCgCzidAndSpCzid(rowSpcgIn.操作ID, rowSpcgIn.商品操作ID)

                        dsSpcgIn.VW_SPXX_SPCG.RemoveVW_SPXX_SPCGRow(rowSpcgIn)

                    End If

                    ' Returns 1 once the user confirms, whether or not the stock reversal
                    ' succeeded.
                    Return 1

                Else
                    Return 0
                End If

            Else
                Return 0
            End If

        Catch ex As Exception
            clsTTrace.TraceError(ex)
            Return -1
        End Try

    End Function

#End Region

End Class
