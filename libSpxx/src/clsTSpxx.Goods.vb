''' <summary>
''' 商品、调价、采购与进货单、库存、盘点, 以及网上商品库(VW_SPXX)的行转为本地商品。
''' 商品名称在库中加密保存(sEncry.EncryptString), 读出时还原为明文(DecryptSpmc)。
''' 库存: 库存信息是每个商品的当前库存, 库存变动记下每一次变动(AddKcsl)。
''' 出错时记录错误并返回 -1 (查询返回传入的DataSet)。
''' </summary>
Partial Public Class clsTSpxx
    ''' <summary>
    ''' Shared arrays are built once; InsertRow, InsertSqlOf and ValuesOf receive the same array, so
    ''' the columns and their values line up.
    ''' </summary>
    Private Shared ReadOnly SpxxCols() As String = ColsOf(dsSpxx.商品信息DataTable.Define)
    Private Shared ReadOnly SptjCols() As String = ColsOf(dsSptj.商品调价DataTable.Define)
    Private Shared ReadOnly SpcgCols() As String = ColsOf(dsSpcg.商品采购DataTable.Define)
    Private Shared ReadOnly JhdCols() As String = ColsOf(dsJhd.进货单DataTable.Define)
    Private Shared ReadOnly PdxxCols() As String = ColsOf(dsPdxx.PDXXDataTable.Define)
    ''' <summary>
    ''' Used both ways: EncryptString when names are written or searched, DecryptString when query
    ''' results are read.
    ''' </summary>
    Private sEncry As New PCLASS_C001.pub.clsTCryptStr
    'clsTCryptStr的密文: 每个字符为一个G-V的字母加3位十六进制
    Private Shared ReadOnly rxSpmcEncrypted As New Text.RegularExpressions.Regex("^([G-V][0-9A-F]{3})*$")
    '商品操作ID出现的表和列 (UpdateSpxxSpCzidLength 一并修改)
    Private Shared ReadOnly SpCzidRefs(,) As String = {{"商品信息", "操作ID"}, {"商品调价", "商品操作ID"}, {"商品采购", "商品操作ID"},
                                                       {"库存信息", "商品操作ID"}, {"库存变动", "商品操作ID"}, {"POS销售商品", "商品操作ID"}}
    '已盘点的商品: 实盘数量为同一条码各次盘点数量之和, 帐面数量为当前库存(没有时为0)
    Private Const PdxxSql As String = "select b.操作ID, b.商品条码, b.商品名称, p.实盘数量, cast(coalesce(k.库存数量,0) as double) as 帐面数量, " &
        "cast(coalesce(b.预设售价,0) as double) as 预设售价{0} from (select SPTM, cast(sum(PDSL) as double) as 实盘数量 from PDXX group by SPTM) p " &
        "inner join 商品信息 b on b.商品条码=p.SPTM left join 库存信息 k on k.商品操作ID=b.操作ID order by b.商品条码"

#Region "商品信息"
    Public Function GetQryLocalSpxx(ByVal ds As dsSpxx, ByVal strWhere As String) As dsSpxx
        ' The condition goes through WhereOf into the SQL, and FillQuery clears the table first
        ' and decrypts the names.
        Return FillQuery(ds, "商品信息", "select * from 商品信息 where " & WhereOf(strWhere))
    End Function

    Public Function GetLocalSpxxTopN(ByVal ds As dsSpxx, ByVal strWhere As String, ByVal iTop As Integer) As dsSpxx
        ' iTop is appended after "limit", so this relies on a database that accepts LIMIT.
        Return FillQuery(ds, "商品信息", "select * from 商品信息 where " & WhereOf(strWhere) & " limit " & iTop)
    End Function

    '条码相同的商品可能有几个
    Public Function GetSpxxFindByBarCode(ByVal ds As dsSpxx, ByVal strCode As String) As dsSpxx
        Return FillQuery(ds, "商品信息", "select * from 商品信息 where 商品条码=@p0", strCode)
    End Function

    Public Function GetSpxxFindByBarCodeForPdxx(ByVal ds As dsSpxx, ByVal strSptm As String) As dsSpxx
        Return GetSpxxFindByBarCode(ds, strSptm)
    End Function

    Public Function GetLocalSpxxByCzid(ByVal ds As dsSpxx, ByVal strCzid As String) As dsSpxx
        Return FillQuery(ds, "商品信息", "select * from 商品信息 where 操作ID=@p0", strCzid)
    End Function

    ''' <summary>
    ''' 任意价销售用的商品: "零称类"中的第一个商品, 售价给为dKczd (为0时收银时输入价格)。
    ''' 没有零称类商品时商品信息为空。
    ''' </summary>
    Public Function GetLocalSpxxByAnyPrice(ByVal ds As dsSpxx, ByVal dKczd As Decimal, ByVal strVvId As String) As dsSpxx
        ' Sorting by 操作ID with limit 1 picks the product with the smallest ID in the 零称类 category.
        ds = FillQuery(ds, "商品信息", "select * from 商品信息 where 所属类别=@p0 order by 操作ID limit 1", "零称类")
        For Each row As dsSpxx.商品信息Row In ds.商品信息
            ' Only the in-memory price changes; AcceptChanges then marks the rows unchanged, so
            ' dKczd does not appear as a pending edit.
            row.预设售价 = dKczd
        Next
        ds.AcceptChanges()
        Return ds
    End Function

    '新增商品: 名称加密保存, 没有CO_ID/VV_ID时取当前用户的
    Public Function InsertLocalSpxxByRow(ByVal row As dsSpxx.商品信息Row) As Integer
        Try
            ' SpxxValues supplies the encrypted name and the fallback CO_ID/VV_ID, in SpxxCols
            ' order.
            Return sData.ExecuteSql(InsertSqlOf("商品信息", SpxxCols), SpxxValues(row))
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            Return -1
        End Try
    End Function

    '与InsertLocalSpxxByRow保存同样值的insert语句(给ExecuteSqls), 出错时为""
    Public Function GetInsertSpxxSql(ByVal row As dsSpxx.商品信息Row) As String
        Try
            ' Each value is written as a literal through SqlValue: strings quoted with quotes
            ' doubled, dates as 'yyyy-MM-dd HH:mm:ss', booleans as 1 or 0, NULL for missing
            ' values.
            Return "insert into 商品信息 (" & String.Join(",", SpxxCols) & ") values (" & String.Join(",", SpxxValues(row).Select(AddressOf SqlValue)) & ")"
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            Return ""
        End Try
    End Function

    '逐条执行, 返回成功的条数; 一条出错不影响其余的, 全部出错时 -1
    Public Function ExecuteSqls(ByVal sqls As ArrayList) As Integer
        Dim iDone As Integer = 0
        For Each strSql As String In sqls
            Try
                sData.ExecuteSql(strSql)
                iDone += 1
            Catch ex As Exception
                clsTTrace.TraceError(ex)
            End Try
        Next
        ' An empty list returns 0, not -1; -1 means at least one statement was tried and none
        ' succeeded.
        If iDone = 0 AndAlso sqls.Count > 0 Then Return -1
        Return iDone
    End Function

    Public Function DeleteLocalSpxxByCzid(ByVal strCzid As String) As Integer
        Return RunSql("delete from 商品信息 where 操作ID=@p0", strCzid)
    End Function

    Public Function UpdateSpxxPriceByCzid(ByVal strCzid As String, ByVal dPrice As Decimal) As Integer
        Return RunSql("update 商品信息 set 预设售价=@p0 where 操作ID=@p1", dPrice, strCzid)
    End Function

    '当前售价, 没有时为""
    Public Function GetLocalSpxxPrice(ByVal strCzid As String) As String
        ' Both fallbacks are "", so a missing product and a failed query look the same to the
        ' caller.
        Return CStr(ScalarOf("", "", "select 预设售价 from 商品信息 where 操作ID=@p0", strCzid))
    End Function

    ''' <summary>
    ''' 各类别的商品数: 表"商品信息", 第0列类别(空的类别为"其它"), 第1列商品数。
    ''' </summary>
    Public Function GetLocalSpxxSplbCount(ByVal ds As DataSet, Optional ByVal strFilter As String = "1=1") As DataSet
        ' The inner select maps both NULL and '' to 其它 before grouping, so they are counted
        ' together; the default "1=1" counts every product.
        Return FillQuery(ds, "商品信息", "select 所属类别, count(*) as 商品数量 from (select case when 所属类别 is null or 所属类别='' then '其它' else 所属类别 end as 所属类别 " &
                         "from 商品信息 where " & WhereOf(strFilter) & ") t group by 所属类别 order by 所属类别")
    End Function

    Public Function IsExistLocalSpxxFindByBarcode(ByVal strBarcode As String) As Boolean
        Return ExistsOf("select count(*) from 商品信息 where 商品条码=@p0", strBarcode)
    End Function

    'ds只是调用者的临时DataSet, 不用它
    Public Function IsExistLocalSpxxFindByCzid(ByVal ds As dsSpxx, ByVal strCzid As String) As Boolean
        Return ExistsOf("select count(*) from 商品信息 where 操作ID=@p0", strCzid)
    End Function

    '商品条码, 没有时为""
    Public Function GetLocalSpxxSptmByCzid(ByVal strCzid As String) As String
        Return CStr(ScalarOf("", "", "select 商品条码 from 商品信息 where 操作ID=@p0", strCzid))
    End Function

    '把还是明文的商品名称加密(已加密的不再加密), 返回加密的条数
    Public Function DoEncryptLocalSpxxSpmc() As Integer
        Try
            Dim lstSql As New List(Of String)
            Dim lstArgs As New List(Of Object())
            ' Products with a NULL name are skipped; each other name is encrypted only if it fails
            ' the cipher pattern.
            For Each row As DataRow In sData.GetDataTable("select 操作ID, 商品名称 from 商品信息 where 商品名称 is not null").Rows
                If Not rxSpmcEncrypted.IsMatch(CStr(row("商品名称"))) Then
                    lstSql.Add("update 商品信息 set 商品名称=@p0 where 操作ID=@p1")
                    lstArgs.Add(New Object() {sEncry.EncryptString(CStr(row("商品名称"))), row("操作ID")})
                End If
            Next
            ' All updates run in one transaction, and the count of queued updates is returned.
            If lstSql.Count > 0 Then sData.ExecuteSqlTran(lstSql, lstArgs)
            Return lstSql.Count
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            Return -1
        End Try
    End Function

    '批量插入(ExecuteSqls)后补上空着的默认值
    Public Function UpdateSpxxDefault() As Integer
        ' coalesce keeps values that are already set, and the WHERE limits the update to rows with
        ' at least one NULL among these five columns.
        Return RunSql("update 商品信息 set 是否使用=coalesce(是否使用,@p0), 是否不积分=coalesce(是否不积分,@p1), 预设售价=coalesce(预设售价,0), " &
                      "库存下限=coalesce(库存下限,0), 操作时间=coalesce(操作时间,@p2) " &
                      "where 是否使用 is null or 是否不积分 is null or 预设售价 is null or 库存下限 is null or 操作时间 is null", True, False, Now)
    End Function

    '操作ID不足18位的商品换一个新的操作ID(引用它的采购、调价、库存和销售记录一起改), 返回商品数
    Public Function UpdateSpxxSpCzidLength() As Integer
        Try
            Dim lstSql As New List(Of String)
            Dim lstArgs As New List(Of Object())
            Dim dt As DataTable = sData.GetDataTable("select 操作ID from 商品信息 where len(操作ID)<18")
            For Each row As DataRow In dt.Rows
                ' One new ID per short product, reused for every reference so the product and its
                ' history stay linked.
                Dim strNew As String = GetCzID("311")
                ' Each old ID produces one update per SpCzidRefs row (six), e.g. three short IDs
                ' give 18 statements in a single transaction.
                For i As Integer = 0 To SpCzidRefs.GetUpperBound(0)
                    lstSql.Add("update " & SpCzidRefs(i, 0) & " set " & SpCzidRefs(i, 1) & "=@p0 where " & SpCzidRefs(i, 1) & "=@p1")
                    lstArgs.Add(New Object() {strNew, row("操作ID")})
                Next
            Next
            If lstSql.Count > 0 Then sData.ExecuteSqlTran(lstSql, lstArgs)
            ' The number of products found is returned, not the number of rows updated.
            Return dt.Rows.Count
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            Return -1
        End Try
    End Function

    '清除旧版本的两位数类别(01-98)
    Public Function UpdateSpxxSplbNull() As Integer
        ' The comparison is on text, so any category sorting strictly between '00' and '99' is
        ' cleared, e.g. '01' to '98' and also '5X'.
        Return RunSql("update 商品信息 set 所属类别=NULL where 所属类别>'00' and 所属类别<'99'")
    End Function

    '空的CO_ID/VV_ID填上当前用户的
    Public Function UpdateSpxxUserCoIDAndVVId() As Integer
        ' When not logged in, UserValue gives NULL, so the columns that were empty stay NULL.
        Return RunSql("update 商品信息 set CO_ID=coalesce(CO_ID,@p0), VV_ID=coalesce(VV_ID,@p1) where CO_ID is null or VV_ID is null",
                      UserValue(gVvCoId), UserValue(gVvUserId))
    End Function
#End Region

#Region "商品调价"
    Public Function InsertLocalSptjByRow(ByVal row As dsSptj.商品调价Row) As Integer
        Return InsertRow("商品调价", SptjCols, row)
    End Function

    Public Function DeleteLocalSptjBySpCzid(ByVal strSpCzid As String) As Integer
        Return RunSql("delete from 商品调价 where 商品操作ID=@p0", strSpCzid)
    End Function
#End Region

#Region "商品采购、进货单"
    '保存一条采购并入库(数量为正)
    Public Function InsertLocalSpcgByRow(ByVal row As dsSpcg.商品采购Row) As Integer
        ' The kind only sets 变动原因; the sign of the stock change comes from the row's 数量.
        Return InsertSpcg(row, EnumKcbdType.采购入库)
    End Function

    '保存一条采购退货(数量已为负)并出库
    Public Function InsertLocalSpcgThByRow(ByVal row As dsSpcg.商品采购Row) As Integer
        Return InsertSpcg(row, EnumKcbdType.采购退货)
    End Function

    '删除该商品的采购记录(strKeepCzid那条除外)并冲回它们入的库存, 返回删除的条数
    Public Function DeleteLocalSpcgBySpCzid(ByVal strSpCzid As String, Optional ByVal strKeepCzid As String = "") As Integer
        Try
            Dim lstSql As New List(Of String)
            Dim lstArgs As New List(Of Object())
            ' With the default "", the condition 操作ID<>'' excludes only rows whose ID is empty.
            Dim dt As DataTable = sData.GetDataTable("select 操作ID, 操作员, 数量, 参考进价 from 商品采购 where 商品操作ID=@p0 and 操作ID<>@p1", strSpCzid, strKeepCzid)
            For Each row As DataRow In dt.Rows
                ' The quantity is negated to undo the receipt: a purchase of 10 adds a change of
                ' -10, still recorded as 采购入库.
                AddKcslSql(lstSql, lstArgs, EnumKcbdType.采购入库, Convert.ToString(row("操作员")), strSpCzid, -Dec0(row("数量")), Dec0(row("参考进价")))
                ' Each delete is queued right after its stock reversal, so both are committed or
                ' rolled back together.
                lstSql.Add("delete from 商品采购 where 操作ID=@p0")
                lstArgs.Add(New Object() {row("操作ID")})
            Next
            If lstSql.Count > 0 Then sData.ExecuteSqlTran(lstSql, lstArgs)
            Return dt.Rows.Count
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            Return -1
        End Try
    End Function

    '删除一条采购记录(调用者已用AddKcsl冲回库存)
    Public Function UnDeleteLocalSpcgByCgCzidAndSpCzid(ByVal strCgCzid As String, ByVal strSpCzid As String) As Integer
        Return RunSql("delete from 商品采购 where 操作ID=@p0 and 商品操作ID=@p1", strCgCzid, strSpCzid)
    End Function

    '最近一次采购的进价, 没有时为0
    Public Function GetLocalSpcgLastPriceBySpCzid(ByVal strSpCzid As String) As Decimal
        ' 操作ID breaks ties between purchases with the same 操作时间.
        Return CDec(ScalarOf(0D, 0D, "select 参考进价 from 商品采购 where 商品操作ID=@p0 order by 操作时间 desc, 操作ID desc limit 1", strSpCzid))
    End Function

    Public Function GetLocalVwSpcgByCzid(ByVal ds As dsVwSpcg, ByVal strCgCzid As String) As dsVwSpcg
        Return FillQuery(ds, "VW_SPXX_SPCG", "select * from VW_SPXX_SPCG where 操作ID=@p0", strCgCzid)
    End Function

    '采购明细(a = 商品采购, b = 商品信息): 表"商品采购"
    Public Function GetQrySpcg(ByVal ds As DataSet, ByVal strWhere As String) As DataSet
        ' A NULL price or quantity counts as 0 in 进货金额.
        Return FillQuery(ds, "商品采购", "select b.商品名称, a.操作ID, a.操作员, a.商品条码, a.参考进价, a.数量, a.上次进价, " &
                         "cast(coalesce(a.参考进价,0)*coalesce(a.数量,0) as double) as 进货金额, a.操作时间, a.进货单操作ID, a.商品操作ID, b.所属类别 " &
                         "from 商品采购 a left join 商品信息 b on b.操作ID=a.商品操作ID where " & WhereOf(strWhere) & " order by a.操作时间, a.操作ID")
    End Function

    '按商品合计的采购(a = 商品采购, b = 商品信息)
    Public Function GetQryTjSpcg(ByVal ds As DataSet, ByVal strWhere As String) As DataSet
        Return FillQuery(ds, "商品采购", "select a.商品操作ID, a.商品条码, b.商品名称, b.所属类别, count(*) as 采购次数, cast(sum(a.数量) as double) as 数量, " &
                         "cast(sum(coalesce(a.参考进价,0)*coalesce(a.数量,0)) as double) as 进货金额 " &
                         "from 商品采购 a left join 商品信息 b on b.操作ID=a.商品操作ID where " & WhereOf(strWhere) &
                         " group by a.商品操作ID, a.商品条码, b.商品名称, b.所属类别 order by a.商品条码")
    End Function

    Public Function InsertJhd(ByVal row As dsJhd.进货单Row) As Integer
        Return InsertRow("进货单", JhdCols, row)
    End Function

    Public Function DelJhd(ByVal strJhdId As String) As Integer
        Return RunSql("delete from 进货单 where 操作ID=@p0", strJhdId)
    End Function

    '进货单(条件不带别名), 供货商为联系人(VVINFO)的商家名称或名字
    Public Function GetQryJhd(ByVal ds As DataSet, ByVal strWhere As String) As DataSet
        ' Supplier name falls back from CO_NAME to VV_NAME to 供货商操作ID to ''; nullif makes an empty
        ' name fall through; strWhere filters 进货单 alone, so it needs no alias.
        Return FillQuery(ds, "进货单", "select j.操作ID, j.操作员, coalesce(nullif(v.CO_NAME,''), nullif(v.VV_NAME,''), j.供货商操作ID, '') as 供货商, " &
                         "j.原始单据号, j.应付金额, j.实付金额, j.进货日期, j.操作时间, j.供货商操作ID " &
                         "from (select * from 进货单 where " & WhereOf(strWhere) & ") j left join VVINFO v on v.VV_ID=j.供货商操作ID order by j.操作时间, j.操作ID")
    End Function

    ''' <summary>
    ''' 别的用户发来的销售数据(卖给本店的商品)存为本店的进货: 每张销售单一张进货单(供货商为卖方),
    ''' 每个销售商品一条采购记录(进价为折后单价)并入库, 全部在一个事务中。
    ''' dsSpcgIn(调用者的临时DataSet)清空后放入这些采购记录。返回采购记录的条数。
    ''' </summary>
    Public Function InsertJhxxFromSpxs(ByVal dsSpxsIn As dsSpxs, ByVal dsSpcgIn As dsSpcg, ByVal strVvId As String) As Integer
        Try
            Dim lstSql As New List(Of String)
            Dim lstArgs As New List(Of Object())
            Dim dsJhdNew As New dsJhd
            dsSpcgIn.商品采购.Clear()
            For Each rowXsd As dsSpxs.POS销售单Row In dsSpxsIn.POS销售单
                ' Items are matched to the sale by 销售操作ID; a sale with no items creates no 进货单.
                Dim rowsXs() As dsSpxs.POS销售商品Row = dsSpxsIn.POS销售商品.Where(Function(r) r.销售操作ID = rowXsd.操作ID).ToArray()
                If rowsXs.Length = 0 Then Continue For
                Dim rowJhd As dsJhd.进货单Row = dsJhdNew.进货单.New进货单Row()
                rowJhd.操作ID = GetCzID("311")
                rowJhd("供货商操作ID") = rowXsd("VV_ID")
                rowJhd("进货日期") = rowXsd("销售日期")
                ' 经办人ID is set only when strVvId is numeric; otherwise it keeps the new row's
                ' default.
                If IsNumeric(strVvId) Then rowJhd.经办人ID = CInt(strVvId)
                rowJhd.原始单据号 = rowXsd.操作ID
                rowJhd.操作员 = strVvId
                rowJhd.操作时间 = Now
                rowJhd.删除标志 = 0
                rowJhd("实付金额") = rowXsd("实付金额")
                rowJhd("应付金额") = rowXsd("应付金额")
                lstSql.Add(InsertSqlOf("进货单", JhdCols))
                lstArgs.Add(ValuesOf(rowJhd, JhdCols))
                For Each rowXs As dsSpxs.POS销售商品Row In rowsXs
                    Dim rowCg As dsSpcg.商品采购Row = dsSpcgIn.商品采购.New商品采购Row()
                    rowCg.操作ID = GetCzID("311")
                    rowCg.门市编号 = strVvId
                    ' The purchase price is the item's discounted amount from the sale.
                    rowCg("参考进价") = rowXs("折后金额")
                    ' The last price and barcode are read now, before any queued insert runs, so
                    ' two items of one product in the same batch get the same last price.
                    rowCg.上次进价 = GetLocalSpcgLastPriceBySpCzid(rowXs.商品操作ID)
                    rowCg.商品条码 = GetLocalSpxxSptmByCzid(rowXs.商品操作ID)
                    rowCg.商品操作ID = rowXs.商品操作ID
                    rowCg("数量") = rowXs("销售数量")
                    rowCg.操作员 = strVvId
                    rowCg.操作时间 = Now
                    rowCg.进货单操作ID = rowJhd.操作ID
                    rowCg("CO_ID") = UserValue(gVvCoId)
                    ' Rows go into dsSpcgIn before the transaction runs.
                    dsSpcgIn.商品采购.Add商品采购Row(rowCg)
                    AddSpcgSql(lstSql, lstArgs, rowCg, EnumKcbdType.采购入库)
                Next
            Next
            If lstSql.Count > 0 Then sData.ExecuteSqlTran(lstSql, lstArgs)
            ' The count is the number of sale items turned into purchases.
            Return dsSpcgIn.商品采购.Rows.Count
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            Return -1
        End Try
    End Function

    Private Function InsertSpcg(ByVal row As DataRow, ByVal kind As EnumKcbdType) As Integer
        Try
            Dim lstSql As New List(Of String)
            Dim lstArgs As New List(Of Object())
            AddSpcgSql(lstSql, lstArgs, row, kind)
            ' Returns 1 whenever the transaction call does not throw.
            sData.ExecuteSqlTran(lstSql, lstArgs)
            Return 1
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            Return -1
        End Try
    End Function

    '一条采购记录及它的库存变动(按其数量)
    Private Sub AddSpcgSql(ByVal lstSql As List(Of String), ByVal lstArgs As List(Of Object()), ByVal row As DataRow, ByVal kind As EnumKcbdType)
        lstSql.Add(InsertSqlOf("商品采购", SpcgCols))
        lstArgs.Add(ValuesOf(row, SpcgCols))
        ' A NULL quantity or price counts as 0 through Dec0, so the stock stays unchanged but a
        ' 库存变动 row is still written.
        AddKcslSql(lstSql, lstArgs, kind, Convert.ToString(row("操作员")), CStr(row("商品操作ID")), Dec0(row("数量")), Dec0(row("参考进价")))
    End Sub
#End Region

#Region "库存"
    ''' <summary>
    ''' 记一次库存变动: 库存变动中记下原因、原有库存、变动数量(可为负)、变动后库存、价格和操作员,
    ''' 库存信息的库存数量加上变动数量(没有该商品的库存时新建)。成功返回1, 出错 -1。
    ''' </summary>
    Public Function AddKcsl(ByVal kind As EnumKcbdType, ByVal strVvId As String, ByVal strSpCzid As String, ByVal dSl As Decimal, ByVal dPrice As Decimal) As Integer
        Try
            Dim lstSql As New List(Of String)
            Dim lstArgs As New List(Of Object())
            AddKcslSql(lstSql, lstArgs, kind, strVvId, strSpCzid, dSl, dPrice)
            sData.ExecuteSqlTran(lstSql, lstArgs)
            Return 1
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            Return -1
        End Try
    End Function

    '一次库存变动的语句; 只用库中的数, 同一事务中同一商品可以变动多次
    Private Sub AddKcslSql(ByVal lstSql As List(Of String), ByVal lstArgs As List(Of Object()), ByVal kind As EnumKcbdType,
                           ByVal strVvId As String, ByVal strSpCzid As String, ByVal dSl As Decimal, ByVal dPrice As Decimal)
        ' A fresh ID for this change; the second statement also uses it to find the 库存变动 row just
        ' inserted.
        Dim strCzid As String = GetCzID("311")
        Dim dtNow As Date = Now
        ' The stock is read inside the statement; with no 库存信息 row it is 0; e.g. stock 5 and dSl
        ' -2 record 原有库存 5 and 库存数量 3.
        lstSql.Add("insert into 库存变动 (操作ID,商品操作ID,变动原因,原有库存,变动数量,库存数量,价格,操作员,操作时间) " &
                   "select @p0,@p1,@p2,coalesce(sum(库存数量),0),@p3,coalesce(sum(库存数量),0)+@p3,@p4,@p5,@p6 from 库存信息 where 商品操作ID=@p1")
        lstArgs.Add(New Object() {strCzid, strSpCzid, CInt(kind), dSl, dPrice, strVvId, dtNow})
        ' Creates a zero-stock row only if the product has none, copying the time from this
        ' change's 库存变动 row, so the update below always finds a row.
        lstSql.Add("insert into 库存信息 (商品操作ID,库存数量,操作时间) select 商品操作ID,0,操作时间 from 库存变动 " &
                   "where 操作ID=@p0 and not exists (select 1 from 库存信息 where 商品操作ID=@p1)")
        lstArgs.Add(New Object() {strCzid, strSpCzid})
        ' This update must come after the 库存变动 insert, which has to read the stock before the
        ' change.
        lstSql.Add("update 库存信息 set 库存数量=库存数量+@p0, 操作时间=@p1 where 商品操作ID=@p2")
        lstArgs.Add(New Object() {dSl, dtNow, strSpCzid})
    End Sub

    '当前库存, 没有库存记录时为0, 出错 -1
    Public Function GetCurKcslBySpczid(ByVal strSpCzid As String) As Decimal
        ' Fallbacks: 0 when the product has no stock row, -1 when the query fails.
        Return CDec(ScalarOf(0D, -1D, "select 库存数量 from 库存信息 where 商品操作ID=@p0", strSpCzid))
    End Function

    '库存查询的条件(b = 商品信息): 类别, 条码、简码或名称
    Public Function getKcxxSearchSql(ByVal strSearch As String, ByVal strSplb As String) As String
        Dim strSql As String = "1=1"
        ' The category must match exactly; SqlText escapes the text for the literal.
        If Not String.IsNullOrEmpty(strSplb) Then strSql &= " and b.所属类别='" & SqlText(strSplb) & "'"
        If Not String.IsNullOrEmpty(strSearch) Then
            strSearch = strSearch.Trim()
            ' 商品名称 is stored encrypted, so the search text is encrypted before the like match
            ' against the stored value.
            strSql &= " and (b.商品条码='" & SqlText(strSearch) & "' or b.商品简码 like '%" & SqlText(strSearch) & "%'" &
                      " or b.商品名称 like '%" & SqlText(sEncry.EncryptString(strSearch)) & "%')"
        End If
        Return strSql
    End Function

    '当前库存(a = 库存信息, b = 商品信息): 表"库存信息", 库存金额按预设售价
    Public Function GetQryKcxx(ByVal ds As DataSet, ByVal strSql As String) As DataSet
        Return FillQuery(ds, "库存信息", "select b.商品名称, b.操作ID, b.所属类别, b.商品条码, a.库存数量, b.预设售价, " &
                         "cast(a.库存数量*coalesce(b.预设售价,0) as double) as 库存金额 " &
                         "from 库存信息 a inner join 商品信息 b on b.操作ID=a.商品操作ID where " & WhereOf(strSql) & " order by b.商品条码")
    End Function

    ''' <summary>
    ''' 库存变动明细的条件(a = 库存变动, b = 商品信息): 类别、条码/简码/名称, 以及变动原因
    ''' (strPdlx为EnumKcbdType的名称或数值, 其它值不筛选)。库存是全店的, 不按用户筛选。
    ''' </summary>
    Public Function getKcxxDetailSql(ByVal strSearch As String, ByVal strSplb As String, ByVal strPdlx As String, ByVal strVvUserId As String) As String
        Dim strSql As String = getKcxxSearchSql(strSearch, strSplb)
        Dim kind As EnumKcbdType
        ' TryParse accepts an enum name or a number, and a number that is not defined in the enum
        ' still parses and filters on that value; other text adds no filter; strVvUserId is not
        ' used.
        If [Enum].TryParse(strPdlx, kind) Then strSql &= " and a.变动原因=" & CInt(kind)
        Return strSql
    End Function

    '库存变动明细: 表"库存信息"
    Public Function GetQryKcxxDetail(ByVal ds As DataSet, ByVal strSql As String) As DataSet
        Return FillQuery(ds, "库存信息", "select b.商品名称, a.操作ID, b.所属类别, a.变动原因, b.商品条码, a.原有库存, a.变动数量, a.库存数量, a.价格, " &
                         "a.操作员, a.操作时间, a.商品操作ID from 库存变动 a left join 商品信息 b on b.操作ID=a.商品操作ID where " & WhereOf(strSql) &
                         " order by a.操作时间, a.操作ID")
    End Function

    '期间内有变动的商品库存(a = 库存信息, b = 商品信息), 填入dsKcxx的表"库存信息"
    Public Function GetQryKcxxAndSpxx(ByVal ds As dsKcxx, ByVal strWhere As String) As DataSet
        Return FillQuery(ds, "库存信息", "select a.商品操作ID, a.库存数量, a.操作时间, b.商品名称, b.商品条码, b.所属类别, b.预设售价, " &
                         "cast(a.库存数量*coalesce(b.预设售价,0) as double) as 库存金额 " &
                         "from 库存信息 a left join 商品信息 b on b.操作ID=a.商品操作ID where " & WhereOf(strWhere) & " order by b.商品条码")
    End Function

    '库存统计: 库存不高于库存下限的商品数
    Public Function GetSpkcTjxx() As Integer
        ' Products with 库存下限 0 or NULL are never counted; the result is 0 when nothing matches and
        ' -1 on error.
        Return CInt(ScalarOf(0, -1, "select count(*) from 库存信息 a inner join 商品信息 b on b.操作ID=a.商品操作ID " &
                                    "where b.库存下限>0 and a.库存数量<=b.库存下限"))
    End Function
#End Region

#Region "盘点"
    Public Function InsertPdxx(ByVal row As dsPdxx.PDXXRow) As Integer
        Return InsertRow("PDXX", PdxxCols, row)
    End Function

    '已盘点的商品: 表"PDXX"(操作ID, 商品条码, 商品名称, 实盘数量, 帐面数量, 预设售价)
    Public Function GetLocalPdxx(ByVal ds As DataSet) As DataSet
        ' An empty {0} adds no extra column.
        Return FillQuery(ds, "PDXX", String.Format(PdxxSql, ""))
    End Function

    '有帐面库存而没有盘点的商品: 表"PDXX"(操作ID, 商品条码, 商品名称, 帐面数量, 预设售价)
    Public Function GetLocalNotPdxx(ByVal ds As DataSet) As DataSet
        Return FillQuery(ds, "PDXX", "select b.操作ID, b.商品条码, b.商品名称, cast(k.库存数量 as double) as 帐面数量, cast(coalesce(b.预设售价,0) as double) as 预设售价 " &
                         "from 库存信息 k inner join 商品信息 b on b.操作ID=k.商品操作ID " &
                         "where k.库存数量<>0 and not exists (select 1 from PDXX p where p.SPTM=b.商品条码) order by b.商品条码")
    End Function

    '已盘点的商品及盈亏数量(实盘 - 帐面), 用于调整库存
    Public Function GetLocalPdxx2Kcxx(ByVal ds As DataSet) As DataSet
        ' 盈亏数量 is 实盘 minus 帐面, e.g. counted 5 against stock 4 gives +1, and no stock row counts as
        ' 0.
        Return FillQuery(ds, "PDXX", String.Format(PdxxSql, ", cast(p.实盘数量-coalesce(k.库存数量,0) as double) as 盈亏数量"))
    End Function

    Public Function TruncateLocalPdxx() As Integer
        ' Deletes every count, not just one operator's.
        Return RunSql("delete from PDXX")
    End Function
#End Region

#Region "网上商品库与本地商品"
    '网上商品库(VW_SPXX)的商品存为本地商品(保留操作ID), 返回存入的条数
    Public Function GetRemoteVwSpxxToLocal(ByVal dsW As libGSpxx.dsVwSpxx) As Integer
        Try
            Dim iCount As Integer = 0
            Dim dsTemp As New dsSpxx
            For Each rowW As libGSpxx.dsVwSpxx.VW_SPXXRow In dsW.VW_SPXX.Rows
                ' dsTemp only supplies new rows and never holds them; a row counts only when its
                ' insert reports more than 0 rows.
                If InsertLocalSpxxByRow(GetRemoteVwSpxxRowToLocal(rowW, dsTemp)) > 0 Then iCount += 1
            Next
            Return iCount
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            Return -1
        End Try
    End Function

    'VW_SPXX的一行转为ds的一个新商品信息行(不加入表), 同名的列照抄, 保留操作ID
    Public Function GetRemoteVwSpxxRowToLocal(ByVal rowW As libGSpxx.dsVwSpxx.VW_SPXXRow, ByVal ds As dsSpxx) As dsSpxx.商品信息Row
        Try
            Dim row As dsSpxx.商品信息Row = ds.商品信息.New商品信息Row()
            For Each col As DataColumn In rowW.Table.Columns
                ' NULL columns are skipped, so the new row keeps the table's defaults; the
                ' plain-text name is encrypted later by SpxxValues.
                If ds.商品信息.Columns.Contains(col.ColumnName) AndAlso Not rowW.IsNull(col) Then row(col.ColumnName) = rowW(col)
            Next
            Return row
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            Return Nothing
        End Try
    End Function

    '该用户的商品的条码(上传到网上商品库用): 表"SPTM", 列"商品条码"
    Public Function GetLocalSpxxSptm(ByVal strVvUserId As String) As DataSet
        ' distinct, and empty or NULL barcodes are left out.
        Return FillQuery(New DataSet, "SPTM", "select distinct 商品条码 from 商品信息 where VV_ID=@p0 and 商品条码 is not null and 商品条码<>''", strVvUserId)
    End Function

    'dsSptm.Tables(0)中各条码(列"商品条码")的本地商品, 名称为明文
    Public Function GetLocalSpxxFromDsSptm(ByVal dsSptm As DataSet) As dsSpxx
        Dim ds As New dsSpxx
        Try
            If dsSptm Is Nothing OrElse dsSptm.Tables.Count = 0 Then Return ds
            For Each row As DataRow In dsSptm.Tables(0).Rows
                ' One query per barcode into the same table; decryption runs once after the loop,
                ' so no name is decrypted twice.
                sData.FillDataSet(ds, "商品信息", "select * from 商品信息 where 商品条码=@p0", row("商品条码"))
            Next
            DecryptSpmc(ds.商品信息)
        Catch ex As Exception
            clsTTrace.TraceError(ex)
        End Try
        Return ds
    End Function
#End Region

#Region "共用"
    '查询填入ds的表strTable(先清空; ds为Nothing时新建), 商品名称还原为明文
    Private Function FillQuery(Of T As {DataSet, New})(ByVal ds As T, ByVal strTable As String, ByVal strSql As String, ByVal ParamArray args() As Object) As T
        ' The New constraint lets a missing DataSet be created here as the caller's typed DataSet.
        If ds Is Nothing Then ds = New T
        Try
            FillTable(ds, strTable, strSql, args)
            ' Names are decrypted only after a successful fill; tables without 商品名称 are left as
            ' they are.
            DecryptSpmc(ds.Tables(strTable))
        Catch ex As Exception
            clsTTrace.TraceError(ex)
        End Try
        Return ds
    End Function

    '商品信息.商品名称存的是加密后的文字, 读出时还原
    Private Sub DecryptSpmc(ByVal dt As DataTable)
        If dt Is Nothing OrElse Not dt.Columns.Contains("商品名称") Then Return
        For Each row As DataRow In dt.Rows
            If Not row.IsNull("商品名称") Then row("商品名称") = sEncry.DecryptString(CStr(row("商品名称")))
        Next
        ' AcceptChanges keeps the decrypted names from showing as pending edits.
        dt.AcceptChanges()
    End Sub

    '商品信息一行要保存的值: 名称加密, 空的CO_ID/VV_ID取当前用户的
    Private Function SpxxValues(ByVal row As DataRow) As Object()
        Dim objValues() As Object = ValuesOf(row, SpxxCols)
        For i As Integer = 0 To SpxxCols.Length - 1
            ' NULL CO_ID and VV_ID get the current login's IDs; a NULL name stays NULL, and only
            ' non-NULL names are encrypted.
            If IsDBNull(objValues(i)) Then
                If SpxxCols(i) = "CO_ID" Then objValues(i) = UserValue(gVvCoId)
                If SpxxCols(i) = "VV_ID" Then objValues(i) = UserValue(gVvUserId)
            ElseIf SpxxCols(i) = "商品名称" Then
                objValues(i) = sEncry.EncryptString(CStr(objValues(i)))
            End If
        Next
        Return objValues
    End Function

    '未登录(为"")时为NULL
    Private Shared Function UserValue(ByVal strId As String) As Object
        ' Turns "" or Nothing into DBNull, so the column is stored as NULL.
        If String.IsNullOrEmpty(strId) Then Return DBNull.Value
        Return strId
    End Function

    Private Shared Function Dec0(ByVal obj As Object) As Decimal
        ' Nothing and DBNull both count as 0, so an empty quantity or price gives a stock change
        ' of 0.
        If obj Is Nothing OrElse IsDBNull(obj) Then Return 0D
        Return CDec(obj)
    End Function

    'SQL字符串中的文字: 单引号加倍, MariaDB上反斜杠也加倍
    Private Function SqlText(ByVal strText As String) As String
        ' Backslashes are doubled before quotes, e.g. O'B\x becomes O''B\\x when not IsMdb.
        If Not IsMdb Then strText = strText.Replace("\", "\\")
        Return strText.Replace("'", "''")
    End Function

    '值在SQL中的写法
    Private Function SqlValue(ByVal obj As Object) As String
        If obj Is Nothing OrElse IsDBNull(obj) Then Return "NULL"
        If TypeOf obj Is String Then Return "'" & SqlText(CStr(obj)) & "'"
        ' Invariant culture keeps the date format independent of the machine's regional settings.
        If TypeOf obj Is Date Then Return "'" & CDate(obj).ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & "'"
        If TypeOf obj Is Boolean Then Return If(CBool(obj), "1", "0")
        ' Numbers use the invariant culture, so 12.5D is written as 12.5 with a dot as the decimal
        ' separator.
        Return Convert.ToString(obj, Globalization.CultureInfo.InvariantCulture)
    End Function
#End Region
End Class
