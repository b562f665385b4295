''' <summary>
''' 销售(POS销售单/POS销售商品, 出库入库记入库存)、利润分析、会员和积分、本地联系人(VVINFO)、权限(VVRIGHT)、
''' 城市和行业字典、发往VV服务器的排队SQL(DBSQL)。
''' 销售查询的别名: a = POS销售商品, b = POS销售单, c = 商品信息 (getSearchSpxsSql按b.操作ID即单号查找)。
''' </summary>
Partial Public Class clsTSpxx

    '利润分析的结果
    Public Structure rltLrfx
        Public dXsje As Decimal         '销售金额
        Public dXscb As Decimal         '销售成本(按预设进价)
        Public dXslr As Decimal         '销售利润
        Public dCgJhDCount As Decimal   '期间的采购进货单数
    End Structure

    ''' <summary>
    ''' Items are inner-joined to their sale head, so items with no matching head never appear.
    ''' Product info is left-joined, so an item whose product is gone still counts, with null
    ''' barcode, unit and preset cost. The leading and trailing spaces let the text be placed
    ''' straight between a select list and a where clause.
    ''' </summary>
    Private Const SPXS_FROM As String = " from POS销售商品 a inner join POS销售单 b on b.操作ID = a.销售操作ID left join 商品信息 c on c.操作ID = a.商品操作ID "

#Region "共用"
    ''' <summary>
    ''' Each column list is built once from its table definition. The same array gives both the
    ''' column order of the insert SQL (InsertSqlOf) and the order of the values (ValuesOf), so the
    ''' two always line up.
    ''' </summary>
    Private Shared ReadOnly XsdCols() As String = ColsOf(dsSpxs.POS销售单DataTable.Define)
    Private Shared ReadOnly XsspCols() As String = ColsOf(dsSpxs.POS销售商品DataTable.Define)
    Private Shared ReadOnly HyxxCols() As String = ColsOf(dsHyxx.HYXXDataTable.Define)
    Private Shared ReadOnly HyjfCols() As String = ColsOf(dsHyjf.HYJFDataTable.Define)
    Private Shared ReadOnly VVInfoCols() As String = ColsOf(dsVVInfo.VVINFODataTable.Define)

    '清空(没有则新建)ds中的表strTable, 先按strDefine("列:类型,…")建好合计要用的数值列, 再填入查询结果(商品名称是明文, 不还原)
    Private Function FillDefined(ByVal ds As DataSet, ByVal strTable As String, ByVal strDefine As String, ByVal strSql As String, ByVal ParamArray args() As Object) As DataSet
        ' A null ds is replaced by a new DataSet. On an error the ds is still returned, so callers
        ' get whatever was filled before the failure.
        If ds Is Nothing Then ds = New DataSet
        Try
            If Not ds.Tables.Contains(strTable) Then ds.Tables.Add(strTable)
            Dim dt As DataTable = ds.Tables(strTable)
            ' The defined columns are added with their types before the query fills the table.
            ' Aggregate results such as sums then land in numeric columns, and a column that
            ' already exists is kept as it is.
            For Each col As DataColumn In New clsTDataTable(Of DataRow)(strTable, strDefine).Columns
                If Not dt.Columns.Contains(col.ColumnName) Then dt.Columns.Add(col.ColumnName, col.DataType)
            Next
            FillTable(ds, strTable, strSql, args)
        Catch ex As Exception
            clsTTrace.TraceError(ex)
        End Try
        Return ds
    End Function

    '销售查询的where: 调用者的条件, 不显示全部时只要当前用户的销售单(单头的别名strXsd, 参数见SpxsArgs)
    Private Function SpxsWhere(ByVal strWhere As String, ByVal bShowAll As Boolean, Optional ByVal strXsd As String = "b") As String
        ' The user filter takes @p0, which SpxsArgs supplies. Both calls must get the same
        ' bShowAll, or the placeholder and the argument array will not match. Because the argument
        ' array holds at most the user id, the caller's condition must be plain text with no
        ' parameters of its own.
        Return " where " & WhereOf(strWhere) & If(bShowAll, "", " and " & strXsd & ".VV_ID = @p0 ")
    End Function

    Private Function SpxsArgs(ByVal bShowAll As Boolean) As Object()
        Return If(bShowAll, New Object() {}, New Object() {gVvUserId})
    End Function

    '计数 > 0; 出错时False
    Private Function ExistsOf(ByVal strSql As String, ByVal ParamArray args() As Object) As Boolean
        Return CInt(ScalarOf(0, -1, strSql, args)) > 0
    End Function
#End Region

#Region "销售"
    '保存一张销售单: 单头POS销售单(0)和全部销售商品在一个事务中, 商品出库
    Public Function InsertSpxs(ByVal ds As dsSpxs) As Integer
        Try
            ' The sale head is taken from row 0, so ds is expected to hold exactly this one sale's
            ' head.
            Return SaveSpxs(ds, ds.POS销售单(0), False)
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            Return -1
        End Try
    End Function

    '保存一张退货单: 刚加入的单头(金额已为负)和退回的商品(数量、金额存为负数), 商品回库
    Public Function InsertSpth(ByVal ds As dsSpxs) As Integer
        Try
            ' The last head row is used because the return head is the one most recently added to
            ' ds. Earlier rows may be other sales.
            Return SaveSpxs(ds, ds.POS销售单(ds.POS销售单.Rows.Count - 1), True)
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            Return -1
        End Try
    End Function

    Private Function SaveSpxs(ByVal ds As dsSpxs, ByVal rowHead As dsSpxs.POS销售单Row, ByVal bTh As Boolean) As Integer
        Dim lstSql As New List(Of String)
        Dim lstArgs As New List(Of Object())
        lstSql.Add(InsertSqlOf("POS销售单", XsdCols))
        lstArgs.Add(ValuesOf(rowHead, XsdCols))
        For Each row As dsSpxs.POS销售商品Row In ds.POS销售商品.Rows
            ' Rows deleted in the grid are skipped; every other item row is inserted, whatever its
            ' RowState.
            If row.RowState = DataRowState.Deleted Then Continue For
            Dim objValues() As Object = ValuesOf(row, XsspCols)
            '取回的挂单商品带着原来的销售操作ID, 一律记到本单
            objValues(Array.IndexOf(XsspCols, "销售操作ID")) = rowHead.操作ID
            Dim dSl As Decimal = CDec(row.销售数量)
            ' For a return, quantity and total are forced negative however they were entered. Both
            ' a row holding 2 and a row holding -2 store -2.
            If bTh Then
                dSl = -Math.Abs(dSl)
                objValues(Array.IndexOf(XsspCols, "销售数量")) = CDbl(dSl)
                objValues(Array.IndexOf(XsspCols, "销售总金额")) = -Math.Abs(row.销售总金额)
            End If
            lstSql.Add(InsertSqlOf("POS销售商品", XsspCols))
            lstArgs.Add(objValues)
            ' The stock change is the negated quantity. A sale of 3 gives -3 (goods out), and a
            ' return stored as -3 gives +3 (goods back). Its SQL joins the same list, so the head,
            ' the items and the stock changes commit or fail together.
            AddKcslSql(lstSql, lstArgs, EnumKcbdType.DefaultValue, row.操作员, row.商品操作ID, -dSl, row.销售单价)
        Next
        Return sData.ExecuteSqlTran(lstSql, lstArgs)
    End Function

    'POS按商品汇总的销售: 表POS销售商品(商品条码, 商品名称, 商品数量, 商品金额)
    Public Function GetQryPosSpxs(ByVal ds As DataSet, ByVal strWhere As String, ByVal bShowAll As Boolean) As DataSet
        ' Rows are grouped by product id. max() only lets the barcode and name be selected without
        ' grouping by them, since each group has one product. Quantity and amount are summed over
        ' all matching items.
        Return FillDefined(ds, "POS销售商品", "商品条码:String,商品名称:String,商品数量:Double,商品金额:Decimal", _
            "select max(c.商品条码) as 商品条码, max(a.商品名称) as 商品名称, sum(a.销售数量) as 商品数量, sum(a.销售总金额) as 商品金额" & _
            SPXS_FROM & SpxsWhere(strWhere, bShowAll) & " group by a.商品操作ID order by max(c.商品条码)", SpxsArgs(bShowAll))
    End Function

    '销售明细: 表POS销售商品(每个销售商品一行)
    Public Function GetQrySpxs(ByVal ds As DataSet, ByVal strWhere As String, ByVal bShowAll As Boolean) As DataSet
        Return FillDefined(ds, "POS销售商品", "商品条码:String,销售单价:Decimal,销售数量:Double,打折率:Decimal,销售总金额:Decimal,折后单价:Decimal", _
            "select a.操作ID as 操作ID, a.商品名称 as 商品名称, c.商品单位 as 商品单位, c.商品条码 as 商品条码, a.操作员 as 操作员, a.销售单价 as 销售单价, " & _
            "a.销售数量 as 销售数量, a.打折率 as 打折率, a.折后金额 as 折后单价, a.销售总金额 as 销售总金额" & _
            SPXS_FROM & SpxsWhere(strWhere, bShowAll) & " order by a.操作时间, a.操作ID", SpxsArgs(bShowAll))
    End Function

    '销售单(单头), 按strOrder排序
    Public Function GetQrySpxsd(ByVal ds As DataSet, ByVal strWhere As String, ByVal strOrder As String, ByVal bShowAll As Boolean) As DataSet
        ' Here the head alias is a, so the caller's condition and strOrder must refer to POS销售单 as
        ' a, not b.
        Dim strSql As String = "select a.* from POS销售单 a" & SpxsWhere(strWhere, bShowAll, "a")
        If Not String.IsNullOrEmpty(strOrder) Then strSql &= " order by " & strOrder
        Return FillQuery(ds, "POS销售单", strSql, SpxsArgs(bShowAll))
    End Function

    '按商品统计销售
    Public Function GetQryTjSpxs(ByVal ds As DataSet, ByVal strWhere As String) As DataSet
        ' Passing True means no per-user filter: the statistics cover every cashier's sales. The
        ' result is ordered by total amount, largest first.
        Return FillDefined(ds, "POS销售商品", "销售数量:Double,销售总金额:Decimal", _
            "select max(c.商品条码) as 商品条码, max(a.商品名称) as 商品名称, sum(a.销售数量) as 销售数量, sum(a.销售总金额) as 销售总金额" & _
            SPXS_FROM & SpxsWhere(strWhere, True) & " group by a.商品操作ID order by sum(a.销售总金额) desc")
    End Function

    '按收银员(VV_ID)统计销售
    Public Function GetQryTjSpxsByVvId(ByVal ds As DataSet, ByVal strWhere As String) As DataSet
        ' count(distinct) is needed because the join gives one row per item. A sale with 3 items
        ' counts as 1 sale while its 3 quantities are summed.
        Return FillDefined(ds, "POS销售单", "销售单数:Int32,销售数量:Double,销售总金额:Decimal", _
            "select b.VV_ID as VV_ID, count(distinct b.操作ID) as 销售单数, sum(a.销售数量) as 销售数量, sum(a.销售总金额) as 销售总金额" & _
            SPXS_FROM & SpxsWhere(strWhere, True) & " group by b.VV_ID order by b.VV_ID")
    End Function

    '期间内的销售单和销售商品, 填入ds
    Public Function GetSpxs(ByVal ds As dsSpxs, ByVal strWhere As String) As DataSet
        Try
            If ds Is Nothing Then ds = New dsSpxs
            ' In these two queries the head is aliased a and the items b, the reverse of
            ' SPXS_FROM. A caller's condition must name head columns with a here.
            Dim strWhereA As String = SpxsWhere(strWhere, True)
            FillTable(ds, "POS销售单", "select a.* from POS销售单 a" & strWhereA & " order by a.操作时间")
            ' Items are ordered by their head's time, so they follow the same order as the heads
            ' filled just above. Only items of heads that match the condition are loaded.
            Return FillTable(ds, "POS销售商品", "select b.* from POS销售单 a inner join POS销售商品 b on b.销售操作ID = a.操作ID" & strWhereA & " order by a.操作时间, b.操作ID")
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            Return ds
        End Try
    End Function

    '利润分析: 期间(含结束日)的销售金额、按预设进价的成本、利润和采购进货单数
    Public Function getLrfxResult(ByVal strStartDate As String, ByVal strEndDate As String) As rltLrfx
        Dim rlt As New rltLrfx
        Try
            ' An end date with no time part is moved to 23:59:59 of that day. This makes the
            ' between range include sales made during the final day.
            If Not strEndDate.Contains(":") Then strEndDate &= " 23:59:59"
            Dim dtStart As Date = Date.Parse(strStartDate)
            Dim dtEnd As Date = Date.Parse(strEndDate)
            ' Cost uses the current preset purchase price from product info, not the price paid at
            ' purchase time. An item whose product is missing adds nothing to the cost sum.
            Dim row As DataRow = sData.GetDataTable("select sum(a.销售总金额) as 销售金额, sum(a.销售数量 * c.预设进价) as 销售成本" & SPXS_FROM & _
                                                    "where a.操作时间 between @p0 and @p1", dtStart, dtEnd).Rows(0)
            rlt.dXsje = Dec0(row(0))
            rlt.dXscb = Dec0(row(1))
            ' For example, sales of 150 with a preset cost of 90 give a profit of 60.
            rlt.dXslr = rlt.dXsje - rlt.dXscb
            ' One purchase order can have several lines in 商品采购, so distinct order ids are counted
            ' rather than rows.
            rlt.dCgJhDCount = CDec(sData.ExecuteScalar("select count(distinct 进货单操作ID) from 商品采购 where 操作时间 between @p0 and @p1", dtStart, dtEnd))
        Catch ex As Exception
            clsTTrace.TraceError(ex)
        End Try
        ' If any step throws, the fields set before the failure keep their values and the rest
        ' stay 0.
        Return rlt
    End Function
#End Region

#Region "会员和积分"
    '会员: strWhere为""或" and (…) or (…)", 整个作为一个条件
    Public Function GetHyxx(ByVal ds As dsHyxx, ByVal strWhere As String) As dsHyxx
        ' WhereOf wraps the whole condition, so its "or" parts cannot escape the where clause.
        Return FillQuery(ds, "HYXX", "select * from HYXX where " & WhereOf(strWhere) & " order by ID")
    End Function

    Public Function InsertHyxx(ByVal row As dsHyxx.HYXXRow) As Integer
        Return InsertRow("HYXX", HyxxCols, row)
    End Function

    Public Function DelLocalHyxx(ByVal strCzid As String) As Integer
        Return RunSql("delete from HYXX where CZID = @p0", strCzid)
    End Function

    '记一条积分: bAdd = True 购物所得(会员SCORE增加), False 兑换消费(SCORE减少, USEDSCORE增加); 会员按卡号(HYXX.ID)
    Public Function InsertHyjf(ByVal row As dsHyjf.HYJFRow, ByVal bAdd As Boolean) As Integer
        Try
            ' The point record and the member update run in one transaction, so the point history
            ' and the member's balance change together.
            Dim lstSql As New List(Of String) From {InsertSqlOf("HYJF", HyjfCols)}
            Dim lstArgs As New List(Of Object()) From {ValuesOf(row, HyjfCols)}
            If bAdd Then
                lstSql.Add("update HYXX set SCORE = coalesce(SCORE, 0) + @p0 where ID = @p1")
            Else
                ' row.USEDSCORE is the point amount in both branches, and @p0 is used twice.
                ' Redeeming 30 from a SCORE of 100 leaves 70 and raises USEDSCORE by 30. A null
                ' balance counts as 0.
                lstSql.Add("update HYXX set SCORE = coalesce(SCORE, 0) - @p0, USEDSCORE = coalesce(USEDSCORE, 0) + @p0 where ID = @p1")
            End If
            lstArgs.Add(New Object() {row.USEDSCORE, row.HYID})
            sData.ExecuteSqlTran(lstSql, lstArgs)
            ' 1 is returned whenever the transaction call completes without an exception; the
            ' value it returns is not checked.
            Return 1
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            Return -1
        End Try
    End Function
#End Region

#Region "本地联系人"
    Public Function GetVVInfo(ByVal ds As dsVVInfo, ByVal strWhere As String) As dsVVInfo
        Return FillQuery(ds, "VVINFO", "select * from VVINFO where " & WhereOf(strWhere) & " order by VV_ID")
    End Function

    '写入ds的全部联系人(不论RowState, 删除了的除外), 返回行数
    Public Function InsertVVInfo(ByVal ds As dsVVInfo) As Integer
        Try
            Dim lstSql As New List(Of String)
            Dim lstArgs As New List(Of Object())
            For Each row As DataRow In ds.VVINFO.Rows
                If row.RowState = DataRowState.Deleted Then Continue For
                lstSql.Add(InsertSqlOf("VVINFO", VVInfoCols))
                lstArgs.Add(ValuesOf(row, VVInfoCols))
            Next
            ' With no rows left to write, the database is not touched and 0 is returned.
            If lstSql.Count = 0 Then Return 0
            Return sData.ExecuteSqlTran(lstSql, lstArgs)
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            Return -1
        End Try
    End Function

    Public Function InsertVVInfoByRow(ByVal row As dsVVInfo.VVINFORow) As Integer
        Return InsertRow("VVINFO", VVInfoCols, row)
    End Function

    Public Function DelVVInfoByVVId(ByVal dVVId As Decimal) As Integer
        Return RunSql("delete from VVINFO where VV_ID = @p0", dVVId)
    End Function

    Public Function IsExistVVInfoByCoName(ByVal strCoName As String) As Boolean
        Return ExistsOf("select count(*) from VVINFO where CO_NAME = @p0", strCoName)
    End Function

    Public Function IsExistVVInfoByVVId(ByVal strVVId As String) As Boolean
        Return ExistsOf("select count(*) from VVINFO where VV_ID = @p0", strVVId)
    End Function

    Public Function IsExistVVInfoByVVName(ByVal strVVName As String) As Boolean
        Return ExistsOf("select count(*) from VVINFO where VV_NAME = @p0", strVVName)
    End Function

    '本地新联系人的VV_ID: 最大的VV_ID + 1(之后的号码也都未用)
    Public Function GetVVInfoNewVVID() As Integer
        Try
            Dim o As Object = sData.ExecuteScalar("select max(VV_ID) from VVINFO")
            If o Is Nothing Then Return 1
            Return CInt(o) + 1
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            Return -1
        End Try
    End Function
#End Region

#Region "权限(VVRIGHT: ADMIN 后台, POS 前台)"
    '是否定义了管理员(即启用了权限管理)
    Public Function IsExistVVAdmin() As Boolean
        Return ExistsOf("select count(*) from VVRIGHT where RIGHTTYPE = 'ADMIN'")
    End Function

    Public Function CheckVVAdminRightByVVId(ByVal strVVId As String) As Boolean
        Return HasVVRight(strVVId, "ADMIN")
    End Function

    Public Function CheckVVPosRightByVVId(ByVal strVVId As String) As Boolean
        Return HasVVRight(strVVId, "POS")
    End Function

    Private Function HasVVRight(ByVal strVVId As String, ByVal strRightType As String) As Boolean
        Return ExistsOf("select count(*) from VVRIGHT where VV_ID = @p0 and RIGHTTYPE = @p1", strVVId, strRightType)
    End Function
#End Region

#Region "城市和行业"
    Public Function GetCnCity(ByVal ds As dsCnCity) As dsCnCity
        Return FillQuery(ds, "CNCITY", "select * from CNCITY order by CITY_ID")
    End Function

    Public Function GetDictBusi(ByVal ds As dsDictBusi) As dsDictBusi
        Return FillQuery(ds, "DICTBUSI", "select * from DICTBUSI order by BUSI_ID")
    End Function
#End Region

#Region "排队的SQL(DBSQL: 由libGSpxx.ExecuteDbSql_Net在VV服务器上执行)"
    '排队一条发往VV服务器的SQL, 本地不执行
    Public Function InsertDbSql(ByVal strSql As String) As Integer
        ' EXNET 0 marks the statement as pending; GetDbSQLDs picks these up. The id comes from
        ' GetCzID with the prefix "SQL".
        Return RunSql("insert into DBSQL (操作ID, SQLTEXT, 操作时间, EXNET) values (@p0, @p1, @p2, 0)", GetCzID("SQL"), strSql, Now)
    End Function

    '等待执行的SQL: 表DBSQL(操作ID, SQLTEXT, 操作时间, EXNET), 按排队的先后
    Public Function GetDbSQLDs(ByVal ds As DataSet) As DataSet
        ' Statements queued at the same time are ordered by id, so the server runs them in a
        ' stable order.
        Return FillQuery(ds, "DBSQL", "select 操作ID, SQLTEXT, 操作时间, EXNET from DBSQL where EXNET = 0 order by 操作时间, 操作ID")
    End Function

    '把ds中(已在VV服务器上执行)的SQL标为已执行
    Public Function UpdateDbSql_ExNetSql(ByVal ds As DataSet) As Integer
        Try
            Dim lstSql As New List(Of String)
            Dim lstArgs As New List(Of Object())
            ' ds must hold a table named DBSQL that includes the 操作ID column, as filled by
            ' GetDbSQLDs. All the rows are marked in one transaction.
            For Each row As DataRow In ds.Tables("DBSQL").Rows
                If row.RowState = DataRowState.Deleted Then Continue For
                lstSql.Add("update DBSQL set EXNET = 1 where 操作ID = @p0")
                lstArgs.Add(New Object() {row("操作ID")})
            Next
            If lstSql.Count = 0 Then Return 0
            Return sData.ExecuteSqlTran(lstSql, lstArgs)
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            Return -1
        End Try
    End Function

    '删除已执行的和排队超过30天的SQL
    Public Function DelDbSqlOldData() As Integer
        ' Statements older than 30 days are removed even if they were never marked as run.
        Return RunSql("delete from DBSQL where EXNET = 1 or 操作时间 < @p0", Now.AddDays(-30))
    End Function

    '查询商品次数的统计: VV服务器(的替代)上没有接收它的计数, 不排队任何SQL; 不改动ds
    Public Function GetDbSqlForSpxxCount(ByVal ds As dsSpxx, ByVal strKey As String) As Integer
        Return 0
    End Function
#End Region
End Class
