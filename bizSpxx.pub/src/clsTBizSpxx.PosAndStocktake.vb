' Finalizes POS sales and refunds, parks and recalls suspended orders through a dsGdd.xml file in
' the working directory, queries sales history, and records stocktake counts. Saving a sale runs
' in a fixed order: insert, print, operator grade counter, the caller's sale count, then member
' points. An exception in the insert skips all later steps, while a print failure is caught inside
' and the later steps still run. Most methods report 1 for done, 0 for nothing found or nothing
' done, and -1 after tracing an exception. The stocktake functions add expression columns for
' differences and build a 合计 totals row by computing over the table.
Option Strict Off
Option Explicit On
Imports PCLASS_B001.pub
Imports libSpxx

Imports System.IO
Partial Public Class clsTBizSpxx

#Region "POS系统-销售部分不分 商品信息表和销售商品表"


#Region "修改pos结算部分增加事务处理"
    Public Function bizSpPosSaveSpxs(ByVal dsSpxsIn As libSpxx.dsSpxs, ByVal strPayJe As String, ByVal strPayMemo As String, ByVal dSaleDate As Date, ByVal strPrintType As String, ByVal strHyCard As String, ByRef iSalesCount As Int32) As clsTResult.rltSpxxPosSave
        Dim rltReturn As clsTResult.rltSpxxPosSave = Nothing
        Try
            ' Only the first POS销售单 row is filled in, so the caller must already have added one,
            ' for example with bizSpPosAddNewXsxx. Any further header rows are left untouched.
            Dim rowPosSale As dsSpxs.POS销售单Row = dsSpxsIn.POS销售单(0)
            ' 应付金额 and 实付金额 below both come from strPayJe. This parse uses the default number
            ' style, while the 实付金额 parse uses the Currency style.
            rowPosSale.应付金额 = Decimal.Parse(strPayJe)
            rowPosSale.会员操作ID = ""
            rowPosSale.备注 = strPayMemo
            rowPosSale.操作时间 = Now
            rowPosSale.CO_ID = sUserMod.gVvCoId
            rowPosSale.VV_ID = sUserMod.gVVUserID
            Dim tsSinceSale As TimeSpan
            ' TimeSpan.Days truncates toward zero. A dSaleDate 5 hours ago gives Days = 0 and the
            ' sale is stamped with Now. One 30 hours ago gives Days = 1 and dSaleDate is kept. A
            ' future date gives a negative Days and also takes Now.
            tsSinceSale = Now - dSaleDate
            If tsSinceSale.Days < 1 Then
                rowPosSale.销售日期 = Now
            Else
                rowPosSale.销售日期 = dSaleDate
            End If
            '修改实付金额以小数位两位的格式保存的问题 20111217
            rowPosSale.实付金额 = Decimal.Parse(strPayJe, Globalization.NumberStyles.Currency)
            ' The insert runs before any printing. If it throws, the outer Catch returns -1 with
            ' the message, and the grade, count and points steps never run.
            sSpxxMod.sSpxx.InsertSpxs(dsSpxsIn)
            ' The print mode is matched against these exact literal strings. Any other value takes
            ' the final branch, which prints nothing.
            If strPrintType = "打印销售单" Then
                ' The large sale slip is only flagged here, and the caller is left to print it.
                rltReturn.bPrintBig = True
                rltReturn.iReturn = 1
            ElseIf strPrintType = "打印小票" Then
                Dim strPrintDataString As String = bizSpPosGetPrintStr(dsSpxsIn)
                Dim sPosPrint As New PCLASS_B001.pub.clsTPosPrint
                ' A printing exception only sets iReturn to -1. The sale is already stored,
                ' bPrintSmall is still set, and the grade, count and points steps still run.
                Try

                    '打印
                    Dim strPrintPort As String = "LPT1"
                    If (sSpxxMod.sCsb.GetGlobalParaMemo("cbxPrint.Text", clsTCsb.EffectRange.Local).Length > 0) Then
                        strPrintPort = sSpxxMod.sCsb.GetGlobalParaMemo("cbxPrint.Text", clsTCsb.EffectRange.Local)
                    End If
                    sPosPrint.PrintString(strPrintDataString, strPrintPort)
                    rltReturn.iReturn = 1
                Catch ex As Exception
                    PCLASS_B001.pub.clsTTrace.TraceError(ex)
                    rltReturn.iReturn = -1
                Finally
                    sPosPrint = Nothing
                End Try
                rltReturn.bPrintSmall = True
            Else
                rltReturn.iReturn = 1
                rltReturn.bPrintBig = False
                rltReturn.bPrintBig = False
            End If

            ' The result of the grade update is not checked. A failure there does not change
            ' rltReturn.
            bizSpPosAddUserSaleSkill()

            ' iSalesCount is ByRef and goes up by one for each sale that gets past the insert.
            iSalesCount += 1

            '添加会员积分 20090409
            bizSpPosHyxxUpdateHyjf(strHyCard, dsSpxsIn)
            Return rltReturn
        Catch ex As Exception
            PCLASS_B001.pub.clsTTrace.TraceError(ex)
            rltReturn.iReturn = -1
            rltReturn.strReturn = ex.Message
            Return rltReturn
        End Try

    End Function
#End Region

    Public Function bizSpPosGetSpxxAnyPrice(ByVal dsSpxxIn As libSpxx.dsSpxx, ByVal dsSpxsIn As libSpxx.dsSpxs, ByVal strSpSl As String, ByVal strCzid As String, ByVal iSpCount As Integer, ByVal dSpSum As Decimal, ByVal strJe As String) As clsTResult.rltSpxxPos
        Dim rltReturn As New clsTResult.rltSpxxPos

        ' Direct price entry is blocked only when the parameter reads exactly "True". Any other
        ' text, including an empty value, lets the lookup run.
        If sSpxxMod.sCsb.GetGlobalParaMemo("ckbDisAnyPrice.Checked", clsTCsb.EffectRange.All) <> "True" Then

            Try

                ' dsSpxxIn is only tested for being non-null, and the lookup result is merged into
                ' the fresh dsSpxx created below.
                If sSpxxMod.sSpxx.IsNotNull(dsSpxxIn) Then
                    Dim dsSpxx As New dsSpxx
                    Dim dSpKczd As Decimal = 0
                    dsSpxx.Merge(sSpxxMod.sSpxx.GetLocalSpxxByAnyPrice(dsSpxx, dSpKczd, sUserMod.gVvUserInfo.VV_ID))

                    If sSpxxMod.sSpxx.IsNotRowNull(dsSpxx) Then
                        rltReturn.strSaleStatus = "销售状态:销售状态"

                        If dsSpxx.商品信息.Rows.Count > 0 Then
                            Dim rowSpxx As dsSpxx.商品信息Row = dsSpxx.商品信息(0)

                            ' Only the first returned product row is passed on. The helper
                            ' receives rltReturn and the running count and total for the sale.
                            bizSpPosAddNewLocalSpxxRow(rowSpxx, dsSpxsIn, strSpSl, strCzid, iSpCount, dSpSum, strJe, rltReturn)
                        Else
                            rltReturn.iReturn = 0

                        End If

                    Else
                        rltReturn.iReturn = 0

                    End If


                Else
                    rltReturn.iReturn = 0

                End If
            Catch ex As Exception
                PCLASS_B001.pub.clsTTrace.TraceError(ex)
                rltReturn.strReturn = "出错了:" & ex.Message
                rltReturn.iReturn = -1

            End Try

        Else

            ' IsTesting suppresses the message box so the function can run without a user
            ' interface. The return code is 0 either way.
            If Not IsTesting Then
                MsgBox("未启用直接输入价格功能,请通过后台设置.", MsgBoxStyle.OkOnly, "中国微利网")
            End If
            rltReturn.iReturn = 0

        End If

        Return rltReturn


    End Function

    ''' <summary>
    ''' Recalls the suspended order strXsd from dsGdd.xml into dsSpxsIn. iSpCount and dSpSum are
    ''' added to, not reset, so the caller's running totals carry on.
    ''' </summary>
    Public Function bizSpPosGetGdsp(ByVal dsSpxsIn As libSpxx.dsSpxs, ByVal strXsd As String, ByRef iSpCount As Integer, ByRef dSpSum As Decimal) As Integer
        Try
            If File.Exists("dsGdd.xml") Then
                Dim dsGdd As New dsSpxs

                dsGdd.ReadXml("dsGdd.xml")

                If sSpxxMod.sSpxx.IsNotRowNull(dsGdd) Then
                    Dim imax As Integer = dsGdd.POS销售商品.Rows.Count
                    ' BeginLoadData suspends notifications, index upkeep and constraints while
                    ' rows are imported. EndLoadData after the loop applies them again.
                    dsSpxsIn.POS销售商品.BeginLoadData()

                    ' The loop runs backwards because each matching row is removed from the same
                    ' table. With matches at indexes 1 and 2, removing 2 first leaves index 1
                    ' where it was, whereas a forward loop would shift rows and skip one.
                    For i As Integer = imax - 1 To 0 Step -1
                        Dim rowGdsp As dsSpxs.POS销售商品Row = dsGdd.POS销售商品(i)

                        ' Item rows are matched on 销售操作ID, while the header below is found by the
                        ' table's primary key. Both must hold the same order id.
                        If rowGdsp.销售操作ID = strXsd Then
                            dsSpxsIn.POS销售商品.ImportRow(rowGdsp)
                            iSpCount = iSpCount + rowGdsp.销售数量
                            dSpSum = dSpSum + rowGdsp.销售总金额
                            dsGdd.POS销售商品.Rows.Remove(rowGdsp)

                        End If

                    Next
                    dsSpxsIn.POS销售商品.EndLoadData()

                    ' Rows.Find uses the primary key of POS销售单. If no header is found, the
                    ' matching items are still moved out of the file.
                    Dim rowGdd As DataRow = dsGdd.POS销售单.Rows.Find(strXsd)
                    If Not IsNothing(rowGdd) Then
                        dsGdd.POS销售单.Rows.Remove(rowGdd)
                    End If

                    ' The file is rewritten with its schema so the next ReadXml restores column
                    ' types and keys. The recalled order is gone from the file, and 1 is returned
                    ' even when no item matched.
                    dsGdd.WriteXml("dsGdd.xml", XmlWriteMode.WriteSchema)

                    Return 1

                Else
                    If Not IsTesting Then
                        MsgBox("没有挂单商品信息", MsgBoxStyle.Critical, "提示")
                    End If
                    Return 0
                End If
            Else
                If Not IsTesting Then
                    MsgBox("没有挂单商品信息", MsgBoxStyle.Critical, "提示")
                End If
                Return 0
            End If
        Catch ex As Exception
            PCLASS_B001.pub.clsTTrace.TraceError(ex)
            Return -1
        End Try

    End Function
    ''' <summary>
    ''' Appends a suspended order to dsGdd.xml. Orders already in the file are read in first so they
    ''' are kept. dsSpxsIn itself is not cleared.
    ''' </summary>
    Public Function bizSpPosSetGdsp(ByVal dsSpxsIn As libSpxx.dsSpxs, ByVal strCzid As String, ByVal strJe As String, ByVal strMemo As String) As Integer
        Try
            Dim dsGdd As New dsSpxs
            If File.Exists("dsGdd.xml") Then
                dsGdd.Clear()
                dsGdd.ReadXml("dsGdd.xml")
            End If
            For Each rowSpxs As dsSpxs.POS销售商品Row In dsSpxsIn.POS销售商品.Rows
                ' Items are imported with their own 销售操作ID. bizSpPosGetGdsp only finds them if
                ' that value equals the strCzid given to the header here.
                dsGdd.POS销售商品.ImportRow(rowSpxs)
            Next


            Dim rowGdd As dsSpxs.POS销售单Row = dsGdd.POS销售单.NewPOS销售单Row
            rowGdd.操作ID = strCzid
            rowGdd.操作员 = sUserMod.gVvUserInfo.VV_ID.ToString
            ' If strJe does not parse, the Catch returns -1 before the file is written, so the
            ' file stays as it was.
            rowGdd.应付金额 = Decimal.Parse(strJe)
            rowGdd.会员操作ID = ""
            rowGdd.备注 = strMemo
            rowGdd.操作时间 = Now
            rowGdd.删除标志 = 0
            dsGdd.POS销售单.Rows.Add(rowGdd)

            dsGdd.WriteXml("dsGdd.xml", XmlWriteMode.WriteSchema)
            dsGdd.Clear()
            Return 1
        Catch ex As Exception
            PCLASS_B001.pub.clsTTrace.TraceError(ex)
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Keeps the cached grade counters in step with the database. Each sale lowers REMAIN by one,
    ''' and when it drops below 1, GRADE goes up and REMAIN restarts at 99. For example, REMAIN 1
    ''' becomes 0, so GRADE 4 becomes 5 and REMAIN becomes 99.
    ''' </summary>
    Public Function bizSpPosAddUserSaleSkill() As Integer

        Try

            ' The stored procedure SP_ADD_GRADE_N is called with the user id and 1. The statement
            ' is built by concatenating those values into the text.
            Dim strSql As String = "execute SP_ADD_GRADE_N " & sUserMod.gVvUserInfo.VV_ID & ",1"
            sUserMod.gVvUserInfo.REMAIN = sUserMod.gVvUserInfo.REMAIN - 1
            If sUserMod.gVvUserInfo.REMAIN < 1 Then
                sUserMod.gVvUserInfo.GRADE = sUserMod.gVvUserInfo.GRADE + 1
                sUserMod.gVvUserInfo.REMAIN = 99
            End If
            ' The cached counters have already changed before this call, so they stay changed even
            ' if the statement fails.
            Return sSpxxMod.sSpxx.InsertDbSql(strSql)

        Catch ex As Exception
            PCLASS_B001.pub.clsTTrace.TraceError(ex)
            Return -1
        End Try
    End Function

    Public Function bizSpPosHyxxUpdateHyjf(ByVal strHyCard As String, ByVal dsSpxsIn As dsSpxs) As Integer
        ' strHyCard must not be Nothing, because this length test sits outside the Try. An empty
        ' card number returns 0 without writing anything.
        If strHyCard.Length > 0 Then
            Dim dsHyjfTemp As New dsHyjf
            Dim rowHyjf As dsHyjf.HYJFRow
            Try
                rowHyjf = dsHyjfTemp.HYJF.NewHYJFRow
                rowHyjf.CZY = sUserMod.gVvUserInfo.VV_ID.ToString
                rowHyjf.CRDATE = Now
                rowHyjf.HYID = strHyCard
                rowHyjf.MEMOINFO = "购物积分"
                ' The points awarded are whatever bizSpPosHyxxGetHyjf derives from the sale data.
                rowHyjf.USEDSCORE = bizSpPosHyxxGetHyjf(dsSpxsIn)
                Return sSpxxMod.sSpxx.InsertHyjf(rowHyjf, True)
            Catch ex As Exception
                PCLASS_B001.pub.clsTTrace.TraceError(ex)
                Return -1
            End Try
        Else
            Return 0
        End If

    End Function


    ''' <summary>
    ''' Starts a new sale by adding a header row. Calling it again adds a second header, and
    ''' bizSpPosSaveSpxs later fills only the first.
    ''' </summary>
    Public Function bizSpPosAddNewXsxx(ByRef dsSpxsIn As dsSpxs, ByVal strCzid As String) As Integer
        Try
            Dim rowPosSale As dsSpxs.POS销售单Row = dsSpxsIn.POS销售单.NewPOS销售单Row
            rowPosSale.CO_ID = sUserMod.gVvCoId
            rowPosSale.VV_ID = sUserMod.gVvUserInfo.VV_ID
            rowPosSale.操作ID = strCzid
            rowPosSale.操作员 = sUserMod.gVvUserInfo.VV_ID
            rowPosSale.会员操作ID = ""
            rowPosSale.操作时间 = Now
            dsSpxsIn.POS销售单.AddPOS销售单Row(rowPosSale)
            Return 1
        Catch ex As Exception
            PCLASS_B001.pub.clsTTrace.TraceError(ex)
            Return -1
        End Try
    End Function
    ' Function bizSpPosThAddNewXsxx 20090407
    Public Function bizSpPosThAddNewXsxx(ByRef dsSpxsIn As dsSpxs, ByVal strCzid As String, ByVal strMemo As String, _
                                         ByVal strYfje As String, ByVal strSfje As String, ByRef iSalesCount As Int32) As Integer
        Try
            Dim rowPosSale As dsSpxs.POS销售单Row = dsSpxsIn.POS销售单.NewPOS销售单Row
            rowPosSale.操作ID = strCzid
            rowPosSale.会员操作ID = ""
            rowPosSale.备注 = strMemo
            rowPosSale.操作时间 = Now
            rowPosSale.销售日期 = Now
            ' The refund amounts are made negative whatever sign is entered. Both "12.50" and
            ' "-12.50" are stored as -12.50.
            Dim dYfje As Decimal = System.Math.Abs(Decimal.Parse(strYfje))
            '修改小数点两位.精度问题 20111217
            Dim dSfje As Decimal = System.Math.Abs(Decimal.Parse(strSfje, Globalization.NumberStyles.Currency))
            rowPosSale.应付金额 = -dYfje
            rowPosSale.实付金额 = -dSfje
            rowPosSale.CO_ID = sUserMod.gVvCoId
            rowPosSale.VV_ID = sUserMod.gVVUserID
            rowPosSale.操作员 = sUserMod.gVVUserID

            dsSpxsIn.POS销售单.AddPOS销售单Row(rowPosSale)

            ' Refunds go through InsertSpth. Unlike a sale, they award no member points, do no
            ' printing, and do not touch the grade counters.
            sSpxxMod.sSpxx.InsertSpth(dsSpxsIn)

            iSalesCount += 1

            Return 1
        Catch ex As Exception
            PCLASS_B001.pub.clsTTrace.TraceError(ex)
            Return -1
        End Try
    End Function

    Public Function bizSpPosGetQrySpxs(ByRef dsSpxsIn As DataSet, ByVal strStartTime As String, ByVal strEndTime As String, ByVal bShowAll As Boolean) As clsTResult.rltSpxxPosTj
        ' dsSpxsIn is cleared before the Try, so a Nothing argument throws to the caller instead
        ' of returning -1.
        dsSpxsIn.Clear()

        Dim rltReturn As New clsTResult.rltSpxxPosTj

        Try

            ' The ByRef argument is replaced by the data set the query returns. getSearchSql turns
            ' the two time strings into the filter.
            dsSpxsIn = sSpxxMod.sSpxx.GetQryPosSpxs(dsSpxsIn, getSearchSql(strStartTime, strEndTime), bShowAll)

            ' A 合计 row is appended to the item table. 商品名称 holds the row count and the two sums
            ' hold quantity and amount. Sums over no rows are DBNull.
            Dim dataNewRow As DataRow = dsSpxsIn.Tables("POS销售商品").NewRow
            dataNewRow.Item("商品条码") = "合计："
            dataNewRow.Item("商品名称") = dsSpxsIn.Tables("POS销售商品").Compute("count(商品名称)", "")
            dataNewRow.Item("商品数量") = dsSpxsIn.Tables("POS销售商品").Compute("sum(商品数量)", "")
            dataNewRow.Item("商品金额") = dsSpxsIn.Tables("POS销售商品").Compute("sum(商品金额)", "")
            dsSpxsIn.Tables("POS销售商品").Rows.Add(dataNewRow)

            If dsSpxsIn.Tables(0).Rows.Count > 0 Then
                ' When Tables(0) is POS销售商品, its last row is the totals row just added, so these
                ' strings show the column sums.
                rltReturn.strSpCount = "总数量:" & dsSpxsIn.Tables(0).Rows.Item(dsSpxsIn.Tables(0).Rows.Count - 1)("商品数量").ToString
                rltReturn.strSpSum = "总金额:" & dsSpxsIn.Tables(0).Rows.Item(dsSpxsIn.Tables(0).Rows.Count - 1)("商品金额").ToString
                rltReturn.iReturn = 1

            Else
                rltReturn.strSpCount = "总数量:0"
                rltReturn.strSpSum = "总金额:0"
                rltReturn.iReturn = 0
            End If

        Catch ex As Exception
            PCLASS_B001.pub.clsTTrace.TraceError(ex)
            rltReturn.iReturn = -1
            rltReturn.strReturn = ex.Message
        End Try
        Return rltReturn
    End Function

    Public Function bizSpPosGetQrySpxsd(ByRef dsSpxsd As DataSet, ByVal strStartTime As String, ByVal strEndTime As String, ByVal bShowAll As Boolean) As Integer
        dsSpxsd.Clear()
        Try

            ' The documents are returned newest first, ordered by 操作ID descending.
            dsSpxsd = sSpxxMod.sSpxx.GetQrySpxsd(dsSpxsd, getSearchSql(strStartTime, strEndTime), "操作ID desc", bShowAll)
            If sSpxxMod.sSpxx.IsNotRowNull(dsSpxsd) Then
                Return 1
            Else
                Return 0
            End If
        Catch ex As Exception
            PCLASS_B001.pub.clsTTrace.TraceError(ex)
            Return -1
        End Try

    End Function
    Public Function bizSpPosGetQrySpxs_d(ByRef dsSpxs_d As DataSet, ByVal strStartTime As String, ByVal strEndTime As String, ByVal bShowAll As Boolean) As Integer
        dsSpxs_d.Clear()
        Try

            dsSpxs_d = sSpxxMod.sSpxx.GetQrySpxs(dsSpxs_d, getSearchSql(strStartTime, strEndTime), bShowAll)
            If sSpxxMod.sSpxx.IsNotRowNull(dsSpxs_d) Then
                Return 1
            Else
                Return 0
            End If
        Catch ex As Exception
            PCLASS_B001.pub.clsTTrace.TraceError(ex)
            Return -1
        End Try

    End Function

#End Region

#Region "/盘点/挂失函数 Public Function bizSp"


    '=== POS盘点对话框显示的商品信息DataGrid函数
    '=== 参数1：
    '=== 返回：rltPdxxPd类
    Public Function bizPdxxGetSppdDataSet( _
    ByRef dsIn As DataSet _
    ) As clsTResult.rltPdxxPd

        Dim rltReturn As New clsTResult.rltPdxxPd

        Try

            ' The ByRef dsIn is replaced by the result of GetLocalPdxx, so the caller must use the
            ' returned reference.
            If IsNothing(dsIn) Then
                dsIn = New DataSet()

            End If

            dsIn = sSpxxMod.sSpxx.GetLocalPdxx(dsIn)

            '=== 记录集非空
            If sSpxxMod.sSpxx.IsNotRowNull(dsIn) Then

                '---- 添加“盈亏金额”列
                Dim dataYkje As New DataColumn
                dataYkje.Caption = "盈亏金额"
                dataYkje.ColumnName = "盈亏金额"
                ' Both columns are computed from the row. For example, 实盘数量 12, 帐面数量 10 and 预设售价
                ' 3.5 give 盈亏数量 2 and 盈亏金额 7.
                dataYkje.Expression = "((实盘数量 - 帐面数量) * 预设售价)"
                dataYkje.DataType = Type.GetType("System.Double")

                '---- 添加“盈亏数量”列
                Dim dataYksl As New DataColumn
                dataYksl.Caption = "盈亏数量"
                dataYksl.ColumnName = "盈亏数量"
                dataYksl.Expression = "(实盘数量 - 帐面数量)"
                dataYksl.DataType = Type.GetType("System.Decimal")

                '---- 添加“盈亏金额”和“盈亏数量”列
                If Not dsIn.Tables(0).Columns.Contains("盈亏金额") Then
                    dsIn.Tables(0).Columns.Add(dataYkje)
                End If
                If Not dsIn.Tables(0).Columns.Contains("盈亏数量") Then
                    dsIn.Tables(0).Columns.Add(dataYksl)
                End If

                ' The totals row is never added to the table. It only holds the Compute results.
                ' count returns 0 on an empty table, while sum returns DBNull, which is shown as
                ' "0" below.
                Dim newRow As DataRow = dsIn.Tables("PDXX").NewRow
                newRow.Item("操作ID") = "合计:"
                newRow.Item("商品条码") = dsIn.Tables("PDXX").Compute("count(商品条码)", "")
                newRow.Item("实盘数量") = dsIn.Tables("PDXX").Compute("sum(实盘数量)", "")
                newRow.Item("帐面数量") = dsIn.Tables("PDXX").Compute("sum(帐面数量)", "")
                newRow.Item("盈亏金额") = dsIn.Tables("PDXX").Compute("sum(盈亏金额)", "")
                newRow.Item("盈亏数量") = dsIn.Tables("PDXX").Compute("sum(盈亏数量)", "")
                If IsDBNull(newRow.Item("商品条码")) Then
                    rltReturn.strRowCount = "共0条"

                Else
                    rltReturn.strRowCount = "共" & newRow.Item("商品条码") & "条"
                End If

                If IsDBNull(newRow.Item("盈亏数量")) Then
                    rltReturn.strLossCount = "0"

                Else
                    ' Option Strict Off lets the object values convert to the String fields
                    ' implicitly.
                    rltReturn.strLossCount = newRow.Item("盈亏数量")
                End If

                If IsDBNull(newRow.Item("盈亏金额")) Then
                    rltReturn.strLossMoney = "0"

                Else
                    rltReturn.strLossMoney = newRow.Item("盈亏金额")
                End If

                rltReturn.iReturn = 1

            Else
                rltReturn.iReturn = 0

            End If

        Catch ex As Exception
            PCLASS_B001.pub.clsTTrace.TraceError(ex)
            If Not IsTesting Then
                MsgBox("很抱歉,出错了:" & ex.Message, MsgBoxStyle.Exclamation, "中国微利网")
            End If
            rltReturn.iReturn = -1
        End Try
        Return rltReturn

    End Function

    '=== 添加盘点记录Function bizPdxxAddSppdRow _20090404
    '=== 参数依次：商品信息dsSpxx，盘点记录dsPdxx，商品条码，商品数量
    Public Function bizPdxxAddSppdRow(ByVal dsSpxxIn As dsSpxx, ByRef dsPdxxIn As DataSet, ByVal strSptm As String, ByVal strPdsl As String) As clsTResult.rltPdxxPd


        Dim rltReturn As New clsTResult.rltPdxxPd

        '=== 在进行盘点之前，如果还没有盘点过，将信息插入到盘点表中
        Try

            ' dsSpxxIn is a reference, so clearing and refilling it here also changes the caller's
            ' data set.
            dsSpxxIn.Clear()
            dsSpxxIn.Merge(sSpxxMod.sSpxx.GetSpxxFindByBarCodeForPdxx(dsSpxxIn, strSptm))


            If sSpxxMod.sSpxx.IsNotRowNull(dsSpxxIn) Then

                Dim strCzdm As String

                strCzdm = dsSpxxIn.商品信息(0).操作ID

                ' A product with no current stock figure gets a zero 盘点调库 entry before counting.
                ' This happens even when strPdsl turns out to be empty.
                If (sSpxxMod.sSpxx.GetCurKcslBySpczid(strCzdm) = 0) Then
                    sSpxxMod.sSpxx.AddKcsl(PCLASS_B001.pub.EnumKcbdType.盘点调库, sUserMod.gVvUserInfo.VV_ID.ToString, strCzdm, 0, 0)
                End If

                ' Plain And evaluates both lengths, so a Nothing barcode or count throws into the
                ' outer Catch and returns -1.
                If (strSptm.Length > 0 And strPdsl.Length > 0) Then

                    Try
                        '=== 调用clsSpxx.InsertPdxx返回：
                        '=== <0: 出错
                        '=== =0:没有插入
                        '=== >0: 插入行数

                        Dim dsPdxxTemp As New dsPdxx
                        Dim newRowPdxx As dsPdxx.PDXXRow
                        newRowPdxx = dsPdxxTemp.PDXX.NewPDXXRow
                        newRowPdxx.CZY = sUserMod.gVvUserInfo.VV_ID
                        newRowPdxx.PDSL = strPdsl
                        newRowPdxx.PDDATE = Now
                        newRowPdxx.SPTM = strSptm

                        If sSpxxMod.sSpxx.InsertPdxx(newRowPdxx) > 0 Then
                            rltReturn.iReturn = 1
                            rltReturn.strReturn = "商品:" & strSptm & "保存成功"
                        Else
                            rltReturn.iReturn = 0
                            rltReturn.strReturn = "商品:" & strSptm & "保存失败,请检查网络"

                        End If

                    Catch ex As Exception
                        PCLASS_B001.pub.clsTTrace.TraceError(ex)
                        rltReturn.iReturn = -1
                        rltReturn.strReturn = ex.Message

                    End Try

                Else
                    If Not IsTesting Then
                        MsgBox("条码或数量不能为空，请检查", MsgBoxStyle.Question, "中国微利网")
                    End If
                    rltReturn.iReturn = 0
                    rltReturn.strReturn = "条码或数量不能为空"
                End If

            Else
                If Not IsTesting Then
                    MsgBox("商品不存在，请检查", MsgBoxStyle.Question, "中国微利网")
                End If
                ' -2 marks an unknown barcode, separate from 0 (blank input or nothing inserted)
                ' and -1 (exception).
                rltReturn.iReturn = -2
                rltReturn.strReturn = "没有该商品"

            End If

        Catch ex As Exception
            PCLASS_B001.pub.clsTTrace.TraceError(ex)
            rltReturn.iReturn = -1
            rltReturn.strReturn = ex.Message
        End Try
        Return rltReturn
    End Function

    '=== POS盘点时，没有盘点到的商品的信息DataGrid
    '=== 参数：数据集dsIn
    '=== 返回：>0:成功;=0:没有查询到;<0:出错
    Public Function bizPdxxGetNotSppdDataSet(ByRef dsNotPdxxIn As DataSet) As clsTResult.rltPdxxPd


        Dim rltReturn As New clsTResult.rltPdxxPd
        Try

            ' Unlike bizPdxxGetSppdDataSet, an existing data set is cleared and merged into, so
            ' the caller's object stays the same.
            If IsNothing(dsNotPdxxIn) Then
                dsNotPdxxIn = New DataSet()
            Else

                dsNotPdxxIn.Clear()
            End If

            dsNotPdxxIn.Merge(sSpxxMod.sSpxx.GetLocalNotPdxx(dsNotPdxxIn))

            '新增帐面金额 20101215
            If Not dsNotPdxxIn.Tables(0).Columns.Contains("帐面金额") Then
                Dim dataZmje As New DataColumn
                dataZmje.Caption = "帐面金额"
                dataZmje.ColumnName = "帐面金额"
                ' For example, 帐面数量 4 with 预设售价 2.5 gives 帐面金额 10. The column is added only once
                ' per data set.
                dataZmje.Expression = "(帐面数量 * 预设售价)"
                dataZmje.DataType = Type.GetType("System.Double")
                dsNotPdxxIn.Tables(0).Columns.Add(dataZmje)
            End If

            '------------------- 将信息输出到文本上
            Dim newRow As DataRow = dsNotPdxxIn.Tables("PDXX").NewRow
            newRow.Item("操作ID") = "合计:"
            newRow.Item("商品条码") = dsNotPdxxIn.Tables("PDXX").Compute("count(商品条码)", "")

            newRow.Item("帐面数量") = dsNotPdxxIn.Tables("PDXX").Compute("sum(帐面数量)", "")
            '加上帐面金额 20101215
            newRow.Item("帐面金额") = dsNotPdxxIn.Tables("PDXX").Compute("sum(帐面金额)", "")

            If IsDBNull(newRow.Item("商品条码")) Then
                rltReturn.strRowCount = "共0条"

            Else
                rltReturn.strRowCount = "共" & newRow.Item("商品条码") & "条"
            End If

            If IsDBNull(newRow.Item("帐面金额")) Then
                rltReturn.strBookMoney = "0"

            Else
                rltReturn.strBookMoney = newRow.Item("帐面金额")
            End If

            ' iReturn is 1 whenever no exception occurs, including an empty result, which shows as
            ' 共0条 with 帐面金额 0.
            rltReturn.iReturn = 1

        Catch ex As Exception
            PCLASS_B001.pub.clsTTrace.TraceError(ex)
            rltReturn.iReturn = -1
            rltReturn.strReturn = ex.Message

        End Try
        Return rltReturn

    End Function

#End Region


End Class
