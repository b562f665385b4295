Imports PCLASS_B001.pub
Imports libSpxx
Imports libSpxx.pub
Imports traceLog.pub
Imports bizUser.pub

Partial Public Class clsTBizSpxx
#Region "查询模块"
    ''' <summary>
    ''' Escapes text before it is spliced between single quotes in SQL. Nothing passes through
    ''' unchanged. On MySQL each backslash is doubled first, so a\b becomes a\\b. On every database
    ''' type each single quote is doubled, so O'Brien becomes O''Brien and cannot end the literal
    ''' early.
    ''' </summary>
    Private Function SqlQuote(ByVal strIn As String) As String
        If strIn Is Nothing Then
            Return strIn
        End If
        If Me.DbType = EnumDbType.DbTypeMySql Then
            strIn = strIn.Replace("\", "\\")
        End If
        Return strIn.Replace("'", "''")
    End Function
    ''' <summary>
    ''' Builds the WHERE body for the purchase-order detail query. It always starts from a time
    ''' range, and when strJhdId is non-empty it also adds a purchase-order ID match. strSearch is
    ''' accepted but plays no part in the text built here.
    ''' </summary>
    Private Function getSearchJhdSqlDetail(ByVal strStartDate As String, ByVal strEndDate As String, ByVal strSearch As String, ByVal strJhdId As String) As String
        Dim strSql As String = ""
        ' An end value with no colon is taken as a bare day and widened to its last second. A
        ' value X becomes X 23:59:59, so rows stamped later that day still fall inside BETWEEN.
        If Not strEndDate.Contains(":") Then
            strEndDate = strEndDate & " 23:59:59"
        End If
        Try
            ' Access needs # around date literals, while SQL Server and MySQL take quoted strings.
            ' For any other DbType no time clause is added at all.
            If Me.DbType = EnumDbType.DbTypeAccess Then
                strSql = strSql & "and (a.操作时间 between #" & SqlQuote(strStartDate) & "# and #" & SqlQuote(strEndDate) & "#) "
            ElseIf Me.DbType = EnumDbType.DbTypeSqlServer Then
                strSql = strSql & "and (a.操作时间 between '" & SqlQuote(strStartDate) & "' and '" & SqlQuote(strEndDate) & "') "
            ElseIf Me.DbType = EnumDbType.DbTypeMySql Then
                strSql = strSql & "and (a.操作时间 between '" & SqlQuote(strStartDate) & "' and '" & SqlQuote(strEndDate) & "') "
            End If
            If strJhdId.Length > 0 Then
                strSql = strSql & " and (a.进货单操作ID = '" & SqlQuote(strJhdId) & "')"
            End If

            ' Every clause starts with "and ", which is four characters. Cutting four characters
            ' off the front leaves text that can follow WHERE directly. An empty string is
            ' returned unchanged.
            If strSql.Trim.Length > 0 Then
                strSql = strSql.Substring(4)
            End If
            Return strSql
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            strSql = " 1=2 "
            Return strSql
        End Try
    End Function
    ''' <summary>
    ''' Builds the WHERE body for sales queries. It uses the same time range and first-clause
    ''' trimming as the detail builder. It also has an optional category match and an optional
    ''' search group joined with OR.
    ''' </summary>
    Private Function getSearchSpxsSql(ByVal strStartDate As String, ByVal strEndDate As String, ByVal strSearch As String, ByVal strSplb As String) As String
        Dim strSql As String = ""
        If Not strEndDate.Contains(":") Then
            strEndDate = strEndDate & " 23:59:59"
        End If

        If Me.DbType = EnumDbType.DbTypeAccess Then
            strSql = strSql & "and (a.操作时间 between #" & SqlQuote(strStartDate) & "# and #" & SqlQuote(strEndDate) & "#) "
        ElseIf Me.DbType = EnumDbType.DbTypeSqlServer Then
            strSql = strSql & "and (a.操作时间 between '" & SqlQuote(strStartDate) & "' and '" & SqlQuote(strEndDate) & "') "
        ElseIf Me.DbType = EnumDbType.DbTypeMySql Then
            strSql = strSql & "and (a.操作时间 between '" & SqlQuote(strStartDate) & "' and '" & SqlQuote(strEndDate) & "') "
        End If
        If strSplb.Length > 0 Then
            strSql = strSql & " and (c.所属类别 = '" & SqlQuote(strSplb) & "')"
        End If
        ' A search string is tried four ways: as an exact barcode (trimmed), as part of the
        ' operation ID, as part of the product name, and as an exact match on the product name's
        ' encrypted form. All four sit inside one set of brackets, so the OR cannot loosen the
        ' time or category clauses before it.
        If strSearch.Length > 0 Then
            strSql = strSql & " and ((c.商品条码 ='" & SqlQuote(strSearch.Trim) & "')"
            strSql = strSql & " or (b.操作ID like '%" & SqlQuote(strSearch) & "%')"
            strSql = strSql & " or (c.商品名称 like '%" & SqlQuote(strSearch) & "%')"
            strSql = strSql & " or (c.商品名称 = '" & SqlQuote(sEncry.EncryptString(strSearch)) & "'))"
        End If
        If strSql.Trim.Length > 0 Then
            strSql = strSql.Substring(4)
        End If
        Return strSql
    End Function
    ''' <summary>
    ''' Runs the purchase-order summary query and appends a total row. It returns 0 when
    ''' IsNotRowNull reports no rows, -1 on failure, and otherwise a row count. dsJhd is ByRef, so
    ''' the caller receives the DataSet the query returns.
    ''' </summary>
    Public Function bizGetCxJhdMain(ByRef dsJhd As DataSet, ByVal strStartDate As String, ByVal strEndDate As String, ByVal strSearch As String) As Integer
        dsJhd = sSpxxMod.sSpxx.GetQryJhd(dsJhd, Me.getSearchJhdSql(strStartDate, strEndDate, strSearch))
        If Me.sSpxxMod.sSpxx.IsNotRowNull(dsJhd) Then
            Try
                ' The total row borrows existing columns. 操作ID carries the 合计 label and 供货商
                ' carries the count of original document numbers. Compute with an empty filter
                ' aggregates every row currently in the table.
                Dim rowTotal As DataRow = dsJhd.Tables("进货单").NewRow
                rowTotal("操作ID") = "合计："
                rowTotal("操作员") = ""
                rowTotal("供货商") = dsJhd.Tables("进货单").Compute("count(原始单据号)", "")
                rowTotal("应付金额") = dsJhd.Tables("进货单").Compute("sum(应付金额)", "")
                dsJhd.Tables("进货单").Rows.Add(rowTotal)
                ' The count is read after the total row has been added. When Tables(0) is this
                ' table, the figure therefore includes the total row.
                Return dsJhd.Tables(0).Rows.Count

            Catch ex As Exception
                PCLASS_B001.pub.clsTTrace.TraceError(ex)
                ' The message box is skipped while IsTesting is true, so automated runs do not
                ' block on a dialog.
                If Not Me.IsTesting() Then
                    MsgBox("出错了,错误码:20001:" & ex.Message())
                End If
                Return -1
            End Try
        Else : Return 0
        End If
    End Function
    ''' <summary>
    ''' Same flow as the summary version, for purchase line items. The filter comes from
    ''' getSearchJhdSqlDetail, which can narrow the rows to one purchase order.
    ''' </summary>
    Public Function bizGetCxJhdDetail(ByRef dsJhdDetail As DataSet, ByVal strStartDate As String, ByVal strEndDate As String, ByVal strSearch As String, ByVal strJhdId As String) As Integer
        dsJhdDetail = sSpxxMod.sSpxx.GetQrySpcg(dsJhdDetail, Me.getSearchJhdSqlDetail(strStartDate, strEndDate, strSearch, strJhdId))
        If Me.sSpxxMod.sSpxx.IsNotRowNull(dsJhdDetail) Then
            Try
                ' Quantities and amounts are summed, while the two price columns are averaged. A
                ' plain sum of unit prices would mean nothing. The text columns are blanked so the
                ' total row shows only figures and the label.
                Dim rowTotal As DataRow = dsJhdDetail.Tables("商品采购").NewRow
                rowTotal("商品名称") = ""
                rowTotal("操作ID") = "合计："
                rowTotal("操作员") = ""
                rowTotal("商品条码") = dsJhdDetail.Tables("商品采购").Compute("count(商品条码)", "")
                rowTotal("参考进价") = dsJhdDetail.Tables("商品采购").Compute("avg(参考进价)", "")
                rowTotal("数量") = dsJhdDetail.Tables("商品采购").Compute("sum(数量)", "")
                rowTotal("上次进价") = dsJhdDetail.Tables("商品采购").Compute("avg(上次进价)", "")
                rowTotal("进货金额") = dsJhdDetail.Tables("商品采购").Compute("sum(进货金额)", "")
                dsJhdDetail.Tables("商品采购").Rows.Add(rowTotal)
                Return dsJhdDetail.Tables(0).Rows.Count

            Catch ex As Exception
                PCLASS_B001.pub.clsTTrace.TraceError(ex)
                If Not Me.IsTesting() Then
                    MsgBox("出错了,错误码:20001:" & ex.Message())
                End If
                Return -1
            End Try
        Else : Return 0
        End If

    End Function
    ''' <summary>
    ''' Loads stock rows for a category and search text, then appends a total row. It returns the
    ''' row count, 0 when there are no rows, or -1 on any exception. Unlike the purchase queries,
    ''' the try block also covers building the SQL and running the query.
    ''' </summary>
    Public Function bizGetCxKcxxGetSpkc(ByRef dsKcxxIn As DataSet, ByVal strSplb As String, ByVal strSearch As String) As Integer
        Try
            Dim strSql As String = sSpxxMod.sSpxx.getKcxxSearchSql(strSearch, strSplb)
            dsKcxxIn = sSpxxMod.sSpxx.GetQryKcxx(dsKcxxIn, strSql)

            If sSpxxMod.sSpxx.IsNotRowNull(dsKcxxIn) Then
                Dim rowTotal As DataRow = dsKcxxIn.Tables("库存信息").NewRow
                rowTotal("商品名称") = ""
                rowTotal("操作ID") = "合计："
                rowTotal("所属类别") = ""
                rowTotal("商品条码") = dsKcxxIn.Tables("库存信息").Compute("count(商品条码)", "")
                rowTotal("库存数量") = dsKcxxIn.Tables("库存信息").Compute("sum(库存数量)", "")
                ' Stock quantity and stock amount are summed, but the preset sale price is
                ' averaged across rows.
                rowTotal("预设售价") = dsKcxxIn.Tables("库存信息").Compute("avg(预设售价)", "")
                rowTotal("库存金额") = dsKcxxIn.Tables("库存信息").Compute("sum(库存金额)", "")
                dsKcxxIn.Tables("库存信息").Rows.Add(rowTotal)
                Return dsKcxxIn.Tables(0).Rows.Count
            Else
                Return 0
            End If
        Catch ex As Exception
            PCLASS_B001.pub.clsTTrace.TraceError(ex)
            If Not Me.IsTesting() Then
                MsgBox("很抱歉，出错了:" & ex.Message)
            End If
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Loads stock-change detail rows. The current user's ID from sUserMod is passed into the SQL
    ''' builder along with category, check type and search text. Failures are only traced and return
    ''' -1, with no message box here.
    ''' </summary>
    Public Function bizGetCxKcxxGetDetailSpkc(ByRef dsKcxxDetailIn As DataSet, ByVal strSplb As String, ByVal strPdlx As String, ByVal strSearch As String) As Integer
        Try
            Dim strSql As String = sSpxxMod.sSpxx.getKcxxDetailSql(strSearch, strSplb, strPdlx, sUserMod.gVVUserID)
            dsKcxxDetailIn = sSpxxMod.sSpxx.GetQryKcxxDetail(dsKcxxDetailIn, strSql)

            If sSpxxMod.sSpxx.IsNotRowNull(dsKcxxDetailIn) Then
                Dim rowTotal As DataRow = dsKcxxDetailIn.Tables("库存信息").NewRow
                rowTotal("商品名称") = ""
                rowTotal("操作ID") = "合计："
                rowTotal("所属类别") = ""
                ' The total row's change reason is set to EnumKcbdType.DefaultValue, presumably so
                ' the column is not left empty like the text columns.
                rowTotal("变动原因") = EnumKcbdType.DefaultValue
                rowTotal("商品条码") = dsKcxxDetailIn.Tables("库存信息").Compute("count(商品条码)", "")
                rowTotal("原有库存") = dsKcxxDetailIn.Tables("库存信息").Compute("sum(原有库存)", "")
                rowTotal("变动数量") = dsKcxxDetailIn.Tables("库存信息").Compute("sum(变动数量)", "")
                ' The total's stock quantity is not computed on its own. It repeats the summed
                ' change quantity, so for example changes of +3 and -1 show 2 in both columns.
                rowTotal("库存数量") = rowTotal("变动数量")
                dsKcxxDetailIn.Tables("库存信息").Rows.Add(rowTotal)
                Return dsKcxxDetailIn.Tables(0).Rows.Count
            Else
                Return 0
            End If
        Catch ex As Exception
            PCLASS_B001.pub.clsTTrace.TraceError(ex)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Runs the detailed sales query (the final True argument goes to GetQrySpxs) and appends a
    ''' total row. Quantity and total amount are summed, while unit price, discount rate and
    ''' discounted price are averaged. dsSpxsDetail is ByVal, so the reassignment on the next line
    ''' is visible only inside this method.
    ''' </summary>
    Public Function bizGetCxSpxsGetDetailSpxs(ByVal dsSpxsDetail As DataSet, ByVal strStartDate As String, _
                                                    ByVal strEndDate As String, ByVal strSearch As String, _
                                                                ByVal strSplb As String) As Integer
        Try
            dsSpxsDetail = Me.sSpxxMod.sSpxx.GetQrySpxs(dsSpxsDetail, getSearchSpxsSql(strStartDate, strEndDate, strSearch, strSplb), True)
            If Me.sSpxxMod.sSpxx.IsNotRowNull(dsSpxsDetail) Then
                Dim rowTotal As DataRow = dsSpxsDetail.Tables("POS销售商品").NewRow
                rowTotal("商品名称") = ""
                rowTotal("商品单位") = ""
                rowTotal("操作ID") = "合计："
                rowTotal("操作员") = ""
                rowTotal("商品条码") = dsSpxsDetail.Tables("POS销售商品").Compute("count(商品条码)", "")
                rowTotal("销售单价") = dsSpxsDetail.Tables("POS销售商品").Compute("avg(销售单价)", "")
                rowTotal("销售数量") = dsSpxsDetail.Tables("POS销售商品").Compute("sum(销售数量)", "")
                rowTotal("打折率") = dsSpxsDetail.Tables("POS销售商品").Compute("avg(打折率)", "")
                rowTotal("销售总金额") = dsSpxsDetail.Tables("POS销售商品").Compute("sum(销售总金额)", "")
                rowTotal("折后单价") = dsSpxsDetail.Tables("POS销售商品").Compute("avg(折后单价)", "")
                dsSpxsDetail.Tables("POS销售商品").Rows.Add(rowTotal)
                Return dsSpxsDetail.Tables(0).Rows.Count
            Else
                Return 0
            End If
        Catch ex As Exception
            PCLASS_B001.pub.clsTTrace.TraceError(ex)
            If Not Me.IsTesting() Then
                MsgBox("出错了,错误码:10003:" & ex.Message())
            End If
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Runs the aggregated sales query through GetQryTjSpxs using the shared sales filter. No total
    ''' row is appended here, so the returned count is just the rows of Tables(0).
    ''' </summary>
    Public Function bizGetCxSpxsGetSpxs(ByVal dsSpxsMain As DataSet, ByVal strStartDate As String, _
                                                    ByVal strEndDate As String, ByVal strSearch As String, _
                                                                ByVal strSplb As String) As Integer
        Try
            dsSpxsMain = Me.sSpxxMod.sSpxx.GetQryTjSpxs(dsSpxsMain, getSearchSpxsSql(strStartDate, strEndDate, strSearch, strSplb))
            If Me.sSpxxMod.sSpxx.IsNotRowNull(dsSpxsMain) Then
                Return dsSpxsMain.Tables(0).Rows.Count
            Else
                Return 0
            End If
        Catch ex As Exception
            PCLASS_B001.pub.clsTTrace.TraceError(ex)
            If Not Me.IsTesting() Then
                MsgBox("出错了,错误码:10003:" & ex.Message())
            End If
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Same as bizGetCxSpxsGetSpxs, except the query goes through GetQryTjSpxsByVvId. The two
    ''' differ only in the query method and the error code shown.
    ''' </summary>
    Public Function bizGetCxSpxsGetSpxsByVvId(ByVal dsSpxsMain As DataSet, ByVal strStartDate As String, _
                                        ByVal strEndDate As String, ByVal strSearch As String, _
                                                    ByVal strSplb As String) As Integer
        Try
            dsSpxsMain = Me.sSpxxMod.sSpxx.GetQryTjSpxsByVvId(dsSpxsMain, getSearchSpxsSql(strStartDate, strEndDate, strSearch, strSplb))
            If Me.sSpxxMod.sSpxx.IsNotRowNull(dsSpxsMain) Then
                Return dsSpxsMain.Tables(0).Rows.Count
            Else
                Return 0
            End If
        Catch ex As Exception
            PCLASS_B001.pub.clsTTrace.TraceError(ex)
            If Not Me.IsTesting() Then
                MsgBox("出错了,错误码:10004:" & ex.Message())
            End If
            Return -1
        End Try
    End Function

#End Region
#Region "Csb模块"
    ''' <summary>
    ''' The stored parameter key is the control's name plus .Checked, so renaming the control loses
    ''' its saved value. A stored True, or nothing stored at all, ticks the box and returns 1. Any
    ''' other value clears it and returns 0. So an unset option defaults to checked.
    ''' </summary>
    Public Function bizCfgGetConfigValueByCheckBox(ByRef ckbIn As CheckBox, ByVal erIn As libSpxx.clsTCsb.EffectRange) As Integer
        Try
            Dim strParaCode As String = ckbIn.Name & ".Checked"
            If sSpxxMod.sCsb.GetGlobalParaMemo(strParaCode, erIn) = "True" Then
                ckbIn.Checked = True
                Return 1
            ElseIf sSpxxMod.sCsb.GetGlobalParaMemo(strParaCode, erIn).Length = 0 Then
                ckbIn.Checked = True
                Return 1
            Else
                ckbIn.Checked = False
                Return 0
            End If
        Catch ex As Exception
            PCLASS_B001.pub.clsTTrace.TraceError(ex)
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' A radio button has three outcomes. True checks it and returns 1, and False clears it and
    ''' also returns 1. Any other value, including an empty one, checks it but returns 0, so 0 here
    ''' means a default was applied.
    ''' </summary>
    Public Function bizCfgGetConfigValueByRadioButton(ByRef rbtIn As RadioButton, ByVal erIn As libSpxx.clsTCsb.EffectRange) As Integer
        Try
            Dim strParaCode As String = rbtIn.Name & ".Checked"
            If sSpxxMod.sCsb.GetGlobalParaMemo(strParaCode, erIn) = "True" Then
                rbtIn.Checked = True
                Return 1
            ElseIf sSpxxMod.sCsb.GetGlobalParaMemo(strParaCode, erIn) = "False" Then
                rbtIn.Checked = False
                Return 1
            Else
                rbtIn.Checked = True
                Return 0
            End If
        Catch ex As Exception
            PCLASS_B001.pub.clsTTrace.TraceError(ex)
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Text is overwritten only when a non-empty value is stored, and then it returns 1. With
    ''' nothing stored the control keeps whatever text it already had and 0 is returned. The key
    ''' uses .Text after the control name.
    ''' </summary>
    Private Function bizCfgGetConfigValueByTextBox(ByRef txtIn As TextBox, ByVal erIn As libSpxx.clsTCsb.EffectRange) As Integer
        Try
            Dim strParaCode As String = txtIn.Name & ".Text"
            If sSpxxMod.sCsb.GetGlobalParaMemo(strParaCode, erIn) <> "" Then
                txtIn.Text = sSpxxMod.sCsb.GetGlobalParaMemo(strParaCode, erIn)
                Return 1
            Else
                Return 0
            End If
        Catch ex As Exception
            PCLASS_B001.pub.clsTTrace.TraceError(ex)
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Same rule as the text box reader, applied to the ComboBox Text property, so a stored value
    ''' need not be one of the list items.
    ''' </summary>
    Public Function bizCfgGetConfigValueByComboBox(ByRef cbxIn As ComboBox, ByVal erIn As libSpxx.clsTCsb.EffectRange) As Integer
        Try
            Dim strParaCode As String = cbxIn.Name & ".Text"
            If sSpxxMod.sCsb.GetGlobalParaMemo(strParaCode, erIn) <> "" Then
                cbxIn.Text = sSpxxMod.sCsb.GetGlobalParaMemo(strParaCode, erIn)
                Return 1
            Else
                Return 0
            End If
        Catch ex As Exception
            PCLASS_B001.pub.clsTTrace.TraceError(ex)
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Stores Checked.ToString, which gives True or False. Those are exactly the strings the
    ''' checkbox and radio readers compare against. The key and range must match what the reader is
    ''' later given, or the value will not be found.
    ''' </summary>
    Public Function bizCfgSetConfigValueByCheckBox(ByVal ckbIn As CheckBox, ByVal erIn As libSpxx.clsTCsb.EffectRange) As Integer
        Try
            Dim strParaCode As String = ckbIn.Name & ".Checked"
            sSpxxMod.sCsb.InsertGlobalParaMemo(strParaCode, ckbIn.Checked.ToString, erIn)
            Return 1
        Catch ex As Exception
            PCLASS_B001.pub.clsTTrace.TraceError(ex)
            Return -1
        End Try
    End Function
    Public Function bizCfgSetConfigValueByRadioButton(ByVal rbtIn As RadioButton, ByVal erIn As libSpxx.clsTCsb.EffectRange) As Integer
        Try
            Dim strParaCode As String = rbtIn.Name & ".Checked"
            sSpxxMod.sCsb.InsertGlobalParaMemo(strParaCode, rbtIn.Checked.ToString, erIn)
            Return 1
        Catch ex As Exception
            PCLASS_B001.pub.clsTTrace.TraceError(ex)
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Stores the text as typed, including an empty string. Since the reader ignores empty values,
    ''' clearing the box and saving leaves the control's design-time text in place on the next load.
    ''' </summary>
    Private Function bizCfgSetConfigValueByTextBox(ByVal txtIn As TextBox, ByVal erIn As libSpxx.clsTCsb.EffectRange) As Integer
        Try
            Dim strParaCode As String = txtIn.Name & ".Text"
            sSpxxMod.sCsb.InsertGlobalParaMemo(strParaCode, txtIn.Text, erIn)
            Return 1
        Catch ex As Exception
            PCLASS_B001.pub.clsTTrace.TraceError(ex)
            Return -1
        End Try
    End Function
    Public Function bizCfgSetConfigValueByComboBox(ByVal cbxIn As ComboBox, ByVal erIn As libSpxx.clsTCsb.EffectRange) As Integer
        Try
            Dim strParaCode As String = cbxIn.Name & ".Text"
            sSpxxMod.sCsb.InsertGlobalParaMemo(strParaCode, cbxIn.Text, erIn)
            Return 1
        Catch ex As Exception
            PCLASS_B001.pub.clsTTrace.TraceError(ex)
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' Restores the settings form from stored parameters. The three flow checkboxes and both radio
    ''' buttons use the current-user range, and every other control uses the all-user range. This
    ''' matches the ranges used when saving. The result is the sum of each reader's return.
    ''' </summary>
    Public Function bizCfgLoadLocalSsmConfig(ByVal ckbFlowLow As CheckBox, ByVal ckbFlowMid As CheckBox, _
                                             ByVal ckbFlowHigh As CheckBox, ByVal cbxSubmitKcxx As CheckBox, _
                                             ByVal cbxSubmitXsxx As CheckBox, ByVal ckbDisablePrice As CheckBox, _
                                             ByVal cbkChangeDate As CheckBox, ByVal ckbDisAnyPrice As CheckBox, _
                                             ByVal ckbDownSpxx As CheckBox, _
                                             ByVal rbtFlowMid As RadioButton, ByVal rbtFlowHigh As RadioButton, _
                                             ByVal txtPosPrnTitle As TextBox, ByVal txtPosPrnTail As TextBox, _
                                             ByVal txtSendToVV As TextBox) As Integer
        ' intResult starts at 0 as an Integer default. A failing reader adds -1, so the sum is not
        ' a clean count of restored values. For example, 13 successes and one failure gives 12.
        Dim intResult As Integer
        intResult = intResult + Me.bizCfgGetConfigValueByCheckBox(ckbFlowLow, clsTCsb.EffectRange.RedBuildCurrentUser)
        intResult = intResult + Me.bizCfgGetConfigValueByCheckBox(ckbFlowMid, clsTCsb.EffectRange.RedBuildCurrentUser)
        intResult = intResult + Me.bizCfgGetConfigValueByCheckBox(ckbFlowHigh, clsTCsb.EffectRange.RedBuildCurrentUser)
        intResult = intResult + Me.bizCfgGetConfigValueByCheckBox(cbxSubmitKcxx, clsTCsb.EffectRange.RedBuildAllUser)
        intResult = intResult + Me.bizCfgGetConfigValueByCheckBox(cbxSubmitXsxx, clsTCsb.EffectRange.RedBuildAllUser)
        intResult = intResult + Me.bizCfgGetConfigValueByCheckBox(ckbDisablePrice, clsTCsb.EffectRange.RedBuildAllUser)
        intResult = intResult + Me.bizCfgGetConfigValueByCheckBox(cbkChangeDate, clsTCsb.EffectRange.RedBuildAllUser)
        intResult = intResult + Me.bizCfgGetConfigValueByCheckBox(ckbDisAnyPrice, clsTCsb.EffectRange.RedBuildAllUser)
        intResult = intResult + Me.bizCfgGetConfigValueByCheckBox(ckbDownSpxx, clsTCsb.EffectRange.RedBuildAllUser)
        intResult = intResult + Me.bizCfgGetConfigValueByRadioButton(rbtFlowMid, clsTCsb.EffectRange.RedBuildCurrentUser)
        intResult = intResult + Me.bizCfgGetConfigValueByRadioButton(rbtFlowHigh, clsTCsb.EffectRange.RedBuildCurrentUser)
        intResult = intResult + Me.bizCfgGetConfigValueByTextBox(txtPosPrnTitle, clsTCsb.EffectRange.RedBuildAllUser)
        intResult = intResult + Me.bizCfgGetConfigValueByTextBox(txtPosPrnTail, clsTCsb.EffectRange.RedBuildAllUser)
        intResult = intResult + Me.bizCfgGetConfigValueByTextBox(txtSendToVV, clsTCsb.EffectRange.RedBuildAllUser)
        Return intResult
    End Function
    ''' <summary>
    ''' Saves the same controls with the same ranges as the load method, then optionally changes the
    ''' query password. It returns 0 when validation fails, -1 on an exception, and otherwise the
    ''' sum of the setter results.
    ''' </summary>
    Public Function bizCfgSaveLocalSsmConfig(ByVal ckbFlowLow As CheckBox, ByVal ckbFlowMid As CheckBox, _
                                                 ByVal ckbFlowHigh As CheckBox, ByVal cbxSubmitKcxx As CheckBox, _
                                                 ByVal cbxSubmitXsxx As CheckBox, ByVal ckbDisablePrice As CheckBox, _
                                                 ByVal cbkChangeDate As CheckBox, ByVal ckbDisAnyPrice As CheckBox, _
                                                 ByVal ckbDownSpxx As CheckBox, _
                                                 ByVal rbtFlowMid As RadioButton, ByVal rbtFlowHigh As RadioButton, _
                                                 ByVal txtPosPrnTitle As TextBox, ByVal txtPosPrnTail As TextBox, _
                                                 ByVal txtSendToVV As TextBox, ByVal txtQryPwd As TextBox) As Integer
        Dim intResult As Integer = 0
        ' At least one of the three flow checkboxes must be ticked. Otherwise nothing is written
        ' and 0 is returned.
        If (Not ckbFlowHigh.Checked) And (Not ckbFlowMid.Checked) And (Not ckbFlowLow.Checked) Then
            If Not Me.IsTesting Then
                MsgBox("请至少选择一种流程", MsgBoxStyle.OkOnly, "星辰商务")
            End If
            Return 0
        Else
            Try
                intResult = intResult + Me.bizCfgSetConfigValueByCheckBox(ckbFlowLow, clsTCsb.EffectRange.RedBuildCurrentUser)
                intResult = intResult + Me.bizCfgSetConfigValueByCheckBox(ckbFlowMid, clsTCsb.EffectRange.RedBuildCurrentUser)
                intResult = intResult + Me.bizCfgSetConfigValueByCheckBox(ckbFlowHigh, clsTCsb.EffectRange.RedBuildCurrentUser)
                intResult = intResult + Me.bizCfgSetConfigValueByCheckBox(cbxSubmitKcxx, clsTCsb.EffectRange.RedBuildAllUser)
                intResult = intResult + Me.bizCfgSetConfigValueByCheckBox(cbxSubmitXsxx, clsTCsb.EffectRange.RedBuildAllUser)
                intResult = intResult + Me.bizCfgSetConfigValueByCheckBox(ckbDisablePrice, clsTCsb.EffectRange.RedBuildAllUser)
                intResult = intResult + Me.bizCfgSetConfigValueByCheckBox(cbkChangeDate, clsTCsb.EffectRange.RedBuildAllUser)
                intResult = intResult + Me.bizCfgSetConfigValueByCheckBox(ckbDisAnyPrice, clsTCsb.EffectRange.RedBuildAllUser)
                intResult = intResult + Me.bizCfgSetConfigValueByCheckBox(ckbDownSpxx, clsTCsb.EffectRange.RedBuildAllUser)
                intResult = intResult + Me.bizCfgSetConfigValueByRadioButton(rbtFlowMid, clsTCsb.EffectRange.RedBuildCurrentUser)
                intResult = intResult + Me.bizCfgSetConfigValueByRadioButton(rbtFlowHigh, clsTCsb.EffectRange.RedBuildCurrentUser)
                intResult = intResult + Me.bizCfgSetConfigValueByTextBox(txtPosPrnTitle, clsTCsb.EffectRange.RedBuildAllUser)
                intResult = intResult + Me.bizCfgSetConfigValueByTextBox(txtPosPrnTail, clsTCsb.EffectRange.RedBuildAllUser)
                intResult = intResult + Me.bizCfgSetConfigValueByTextBox(txtSendToVV, clsTCsb.EffectRange.RedBuildAllUser)
                ' A blank password box means keep the current query password, and it is changed
                ' only when the database is ready. The ID goes through Str, which puts a leading
                ' space before a non-negative number. The password is stored in DesBase64Encrypt
                ' form, and this step adds nothing to intResult.
                If txtQryPwd.Text.Trim.Length > 0 Then
                    If Me.IsDbReady Then
                        sUserMod.sVVUser.PassQryChg(Str(sUserMod.gVvUserInfo.VV_ID), sEncry.DesBase64Encrypt(txtQryPwd.Text))
                    End If
                End If

            Catch ex As Exception
                PCLASS_B001.pub.clsTTrace.TraceError(ex)
                Return -1
            End Try
            Return intResult
        End If
    End Function
#End Region
End Class
