Imports System.Windows.Forms
Imports bizSpxx.pub
Imports PCLASS_B001.pub
Imports libSpxx

'销售查询和统计, 采购、库存、利润查询, 盘点, 手机盘点, 会员和积分
<Collection("biz")>
Public Class JobsQueryTests

    '给行的各列赋值: 列名, 值, …
    Private Shared Function Cols(Of T As DataRow)(ByVal row As T, ByVal ParamArray kv() As Object) As T
        ' Reads kv in pairs: name at i and value at i + 1. An odd count throws
        ' IndexOutOfRangeException on the last name. The same row is returned, so calls can be
        ' nested inside Add…Row.
        For i As Integer = 0 To kv.Length - 1 Step 2
            row(CStr(kv(i))) = kv(i + 1)
        Next
        Return row
    End Function

    '本测试自己的商品(条码不与别的测试相同), 售价10, 进价6; 返回操作ID
    Private Shared Function NewSp(ByVal sBiz As clsTBizSpxx, ByVal strSptm As String, ByVal strSplb As String) As String
        ' The row comes from a new dataset's table but is not added to it; it goes straight to
        ' InsertLocalSpxxByRow. The sale price 10 and purchase price 6 are the base for the sales
        ' and profit figures below.
        Dim row = Cols(New dsSpxx().商品信息.New商品信息Row(), "操作ID", ID("311"), "商品条码", strSptm, "商品名称", "名", "所属类别", strSplb, "预设售价", 10, "预设进价", 6)
        sBiz.sSpxxMod.sSpxx.InsertLocalSpxxByRow(row)
        Return row.操作ID
    End Function

    '一张销售单: (商品操作ID, 数量)…, 单价10; 返回单号
    Private Shared Function NewSale(ByVal sBiz As clsTBizSpxx, ByVal strVVId As String, ByVal dtTime As Date, ByVal ParamArray lines() As Object) As String
        ' lines holds (product ID, quantity) pairs, and each line is priced at 10 with a total of
        ' 10 × quantity, e.g. 3 gives 30. The header and all lines share dtTime, so date filters
        ' put them on the same day.
        Dim ds As New dsSpxs
        Dim strXsd As String = ID("XSD")
        ds.POS销售单.AddPOS销售单Row(Cols(ds.POS销售单.NewPOS销售单Row, "操作ID", strXsd, "操作时间", dtTime, "VV_ID", strVVId))
        For i As Integer = 0 To lines.Length - 1 Step 2
            ds.POS销售商品.AddPOS销售商品Row(Cols(ds.POS销售商品.NewPOS销售商品Row, "操作ID", ID("XSP"), "商品操作ID", lines(i),
                "销售单价", 10, "销售数量", lines(i + 1), "销售总金额", 10 * CInt(lines(i + 1)), "操作时间", dtTime))
        Next
        Assert.True(sBiz.sSpxxMod.sSpxx.InsertSpxs(ds) > 0)
        Return strXsd
    End Function

    ''' <summary>
    ''' GetCZID with a prefix gives a new operation ID. With an empty prefix, the tests use it as a
    ''' unique category name and barcode suffix.
    ''' </summary>
    Private Shared Function ID(ByVal strPrefix As String) As String
        Return New clsTComm().GetCZID(strPrefix)
    End Function

    '合计行(最后一行)
    Private Shared Function Total(ByVal ds As DataSet, ByVal strCol As String) As Decimal
        ' Reads the named column from the last row of the first table, where the queries put their
        ' total row.
        Return CDec(ds.Tables(0).Rows(ds.Tables(0).Rows.Count - 1)(strCol))
    End Function

    '日期范围内(含结束日整天)的销售及合计行, 只看自己的; 按商品、按VV号统计; 明细按单号、按条码
    <Theory>
    <InlineData(EnumDbType.DbTypeAccess)>
    <InlineData(EnumDbType.DbTypeSqlServer)>
    Public Sub SalesQueriesAndStatistics(ByVal dbType As EnumDbType)
        ' The range is 5–6 March. The 8 PM sale on the 6th shows that the end day counts in full,
        ' and the sale on 8 March falls outside the range.
        Const D1 As String = "2011-03-05", D2 As String = "2011-03-06"
        Dim sBiz As clsTBizSpxx = Biz(dbType)
        ' strU is the category of both products and the suffix of their barcodes, so
        ' category-filtered queries see only this test's rows.
        Dim strU As String = ID("")
        Dim strP1 As String = NewSp(sBiz, "A" & strU, strU), strP2 As String = NewSp(sBiz, "B" & strU, strU)
        Dim strVVId As String = SignedIn(sBiz)
        Dim strXsd1 As String = NewSale(sBiz, "2001", #3/5/2011 10:00:00 AM#, strP1, 2, strP2, 1)
        NewSale(sBiz, strVVId, #3/6/2011 8:00:00 PM#, strP1, 3)
        NewSale(sBiz, "2001", #3/8/2011 10:00:00 AM#, strP1, 9)

        Dim ds As New DataSet
        Dim rlt As clsTResult.rltSpxxPosTj = sBiz.bizSpPosGetQrySpxs(ds, D1, D2, True)
        ' True counts all sales in the range: 2 + 1 + 3 = 6 units at 10, giving 60. Replace(".00",
        ' "") makes the amount text compare the same with or without decimals. False counts only
        ' the signed-in user's sale of 3.
        Assert.Equal({"总数量:6", "总金额:60"}, {rlt.strSpCount, rlt.strSpSum.Replace(".00", "")})
        Assert.Equal("总数量:3", sBiz.bizSpPosGetQrySpxs(ds, D1, D2, False).strSpCount)
        ' The range holds two sale headers and three sale lines.
        Assert.Equal({1, 2}, {sBiz.bizSpPosGetQrySpxsd(ds, D1, D2, True), ds.Tables("POS销售单").Rows.Count})
        Assert.Equal({1, 3}, {sBiz.bizSpPosGetQrySpxs_d(ds, D1, D2, True), ds.Tables("POS销售商品").Rows.Count})
        Dim bs As New BindingSource With {.DataMember = "POS销售单"}
        Assert.Equal(2, sBiz.bizGetTjXsxxDay(D1, D2, bs))
        Assert.Equal(3, sBiz.bizGetTjXsxxTop(D1, "2011-03-08", bs))

        Dim dsTj() As DataSet = {New DataSet, New DataSet, New DataSet}
        ' Grouped by product within category strU, there are two rows. The first row holds P1's 2
        ' + 3 = 5 units.
        Assert.Equal(2, sBiz.bizGetCxSpxsGetSpxs(dsTj(0), D1, D2, "", strU))
        Assert.Equal(5.0, CDbl(dsTj(0).Tables(0).Rows(0)("销售数量")))
        Assert.Equal(2, sBiz.bizGetCxSpxsGetSpxsByVvId(dsTj(1), D1, D2, "", strU))
        ' The signed-in user's total is the single in-range sale of 3 × 10 = 30.
        Assert.Equal(30D, CDec(dsTj(1).Tables(0).Select("VV_ID='" & strVVId & "'")(0)("销售总金额")))
        '明细加合计行: 按单号为该单的两行, 按条码为该商品的两行
        Assert.Equal({3D, 3D}, {sBiz.bizGetCxSpxsGetDetailSpxs(dsTj(2), D1, D2, strXsd1.Substring(3), ""), Total(dsTj(2), "销售数量")})
        Assert.Equal({3D, 50D}, {sBiz.bizGetCxSpxsGetDetailSpxs(dsTj(2), D1, D2, "A" & strU, strU), Total(dsTj(2), "销售总金额")})
    End Sub

    '采购明细和合计, 进货单及其明细, 库存和库存变动, 每日库存, 利润
    <Theory>
    <InlineData(EnumDbType.DbTypeAccess)>
    <InlineData(EnumDbType.DbTypeSqlServer)>
    Public Sub PurchaseStockAndProfitQueries(ByVal dbType As EnumDbType)
        Const D1 As String = "2011-04-05", D2 As String = "2011-04-06"
        Dim sBiz As clsTBizSpxx = Biz(dbType)
        Dim sSpxx As clsTSpxx = sBiz.sSpxxMod.sSpxx
        Dim strU As String = ID("")
        Dim strQ1 As String = NewSp(sBiz, "C" & strU, strU), strQ2 As String = NewSp(sBiz, "D" & strU, strU)
        '两张进货单(进价5): 4月5日 Q1×3、Q2×2, 4月6日 Q1×1; 4月6日卖出Q1×2
        Dim lstJhd As New List(Of String)
        ' Each array is {time, product, quantity, product, quantity…}. The inner loop starts at
        ' index 1 and steps by 2. An order ID is added first, so every line of that order can
        ' record lstJhd.Last as its 进货单操作ID.
        For Each jhd As Object() In {New Object() {#4/5/2011 9:00:00 AM#, strQ1, 3, strQ2, 2}, New Object() {#4/6/2011 9:00:00 PM#, strQ1, 1}}
            lstJhd.Add(ID("311"))
            For i As Integer = 1 To jhd.Length - 1 Step 2
                sSpxx.InsertLocalSpcgByRow(Cols(New dsSpcg().商品采购.New商品采购Row(), "操作ID", ID("311"), "商品操作ID", jhd(i),
                    "数量", jhd(i + 1), "参考进价", 5, "操作时间", jhd(0), "进货单操作ID", lstJhd.Last))
            Next
            ' 应付金额 is 25 for the two-line order (3×5 + 2×5) and 5 for the one-line order. Each
            ' 原始单据号 is strU plus the running order count, so it is unique.
            sSpxx.InsertJhd(Cols(New dsJhd().进货单.New进货单Row(), "操作ID", lstJhd.Last, "原始单据号", strU & lstJhd.Count, "操作时间", jhd(0), "应付金额", If(jhd.Length > 3, 25, 5)))
        Next
        NewSale(sBiz, "2001", #4/6/2011 10:00:00 AM#, strQ1, 2)

        '每个表格一个DataSet, 如窗口
        Dim ds() As DataSet = Enumerable.Range(0, 6).Select(Function(i) New DataSet).ToArray()
        ' Purchase detail has three lines plus a total row, worth (3 + 2 + 1) × 5 = 30. The order
        ' list has two orders plus a total of 25 + 5. The first order's detail has two lines plus
        ' a total quantity of 5.
        Assert.Equal({4D, 30D}, {sBiz.bizGetCxSpcgDay(ds(0), D1, D2, strU, ""), Total(ds(0), "进货金额")})
        Assert.Equal(2, sBiz.bizGetCxSpcgDayTj(ds(1), D1, D2, strU, ""))
        Assert.Equal({3D, 30D}, {sBiz.bizGetCxJhdMain(ds(2), D1, D2, strU), Total(ds(2), "应付金额")})
        Assert.Equal({3D, 5D}, {sBiz.bizGetCxJhdDetail(ds(3), D1, D2, "", lstJhd(0)), Total(ds(3), "数量")})
        ' Stock is Q1 (3 + 1 − 2 = 2) and Q2 (2) plus a total row of 4. The stock-change list has
        ' three purchase lines and one sale plus a total row, with a net change of 6 − 2 = 4.
        Assert.Equal({3D, 4D}, {sBiz.bizGetCxKcxxGetSpkc(ds(4), strU, ""), Total(ds(4), "库存数量")})
        Assert.Equal({5D, 4D}, {sBiz.bizGetCxKcxxGetDetailSpkc(ds(5), strU, "", ""), Total(ds(5), "变动数量")})
        Dim strToday As String = Today.ToString("yyyy-MM-dd")
        Dim dsKc As New dsKcxx
        Assert.Equal(1, sBiz.bizGetTjKcxxDay(strToday, strToday, dsKc))
        Assert.Equal(2, dsKc.库存信息.Select("所属类别='" & strU & "'").Length)
        ' The daily stock and profit queries run for today's date; the category is expected to
        ' have two stock rows.
        Assert.True(sBiz.bizGetTjXslrDay(strToday, strToday, New BindingSource With {.DataMember = "库存信息"}) >= 2)
        '利润: 卖2个, 售价10, 预设进价6; 4月6日一张进货单
        Dim rltLr As New clsTSpxx.rltLrfx
        Assert.Equal(1, sBiz.bizGetTjXslrDetail(rltLr, D2, D2))
        ' Sales 2 × 10 = 20, cost 2 × 6 = 12 using the preset purchase price rather than the order
        ' price of 5, profit 8, and one purchase order dated 6 April.
        Assert.Equal({20D, 12D, 8D, 1D}, {rltLr.dXsje, rltLr.dXscb, rltLr.dXslr, rltLr.dCgJhDCount})
    End Sub

    '日期的预设; 其它选项不改日期
    <Fact>
    Public Sub DatePresets()
        Dim cbx As New ComboBox
        Dim dtpStart As New DateTimePicker, dtpEnd As New DateTimePicker
        ' The first of the current month, so last month runs from dtFirst.AddMonths(-1) to
        ' dtFirst.AddDays(-1). For example, a date in March gives 1 February to the last day of
        ' February.
        Dim dtFirst As New Date(Today.Year, Today.Month, 1)
        For Each kv In New Dictionary(Of String, Date()) From {{"上月", {dtFirst.AddMonths(-1), dtFirst.AddDays(-1)}},
                {"所有", {#1/1/1900#, Today}}, {"其它", {#1/1/1900#, Today}}, {"上年", {New Date(Today.Year - 1, 1, 1), New Date(Today.Year - 1, 12, 31)}}}
            ' Each preset is added and selected, and then the handler sets both pickers. "其它"
            ' expects the same range as "所有", which comes just before it in the list.
            cbx.SelectedIndex = cbx.Items.Add(kv.Key)
            BizAccess.bizEvtDateKindChanged(cbx, dtpStart, dtpEnd)
            Assert.Equal(kv.Value, {dtpStart.Value, dtpEnd.Value})
        Next
    End Sub

    '盘点数量保存, 盈亏, 未盘点的商品, 按盘点结果调整库存并清空盘点
    <Theory>
    <InlineData(EnumDbType.DbTypeAccess)>
    <InlineData(EnumDbType.DbTypeSqlServer)>
    Public Sub Stocktake(ByVal dbType As EnumDbType)
        Dim sBiz As clsTBizSpxx = Biz(dbType)
        SignedIn(sBiz)
        Dim sSpxx As clsTSpxx = sBiz.sSpxxMod.sSpxx
        Dim strU As String = ID("")
        Dim strR1 As String = NewSp(sBiz, "E" & strU, ""), strR2 As String = NewSp(sBiz, "F" & strU, "")
        ' Stock-in of 10 units of R1 and 5 units of R2, both at cost 6.
        sSpxx.AddKcsl(EnumKcbdType.入库, "2001", strR1, 10, 6)
        sSpxx.AddKcsl(EnumKcbdType.入库, "2001", strR2, 5, 6)
        Dim dsPd As New DataSet
        ' An unknown barcode returns -2. Two counts for E, 5 and then 3, add up to 8 further down,
        ' so the entries accumulate.
        Assert.Equal(-2, sBiz.bizPdxxAddSppdRow(New dsSpxx, dsPd, "X" & strU, "1").iReturn)
        Assert.Equal(1, sBiz.bizPdxxAddSppdRow(New dsSpxx, dsPd, "E" & strU, "5").iReturn)
        Assert.Equal(1, sBiz.bizPdxxAddSppdRow(New dsSpxx, dsPd, "E" & strU, "3").iReturn)

        Assert.Equal(1, sBiz.bizPdxxGetSppdDataSet(dsPd).iReturn)
        Dim rowPd As DataRow = dsPd.Tables("PDXX").Select("商品条码='E" & strU & "'").Single()
        ' Counted 8 against stock 10 gives a shortfall of −2. The value is −2 × 10 = −20, using
        ' the sale price of 10, not the cost of 6.
        Assert.Equal({8D, -2D, -20D}, {CDec(rowPd("实盘数量")), CDec(rowPd("盈亏数量")), CDec(rowPd("盈亏金额"))})
        Dim dsNot As New DataSet
        Assert.Equal(1, sBiz.bizPdxxGetNotSppdDataSet(dsNot).iReturn)
        ' Among products with this suffix, only R2 has not been counted; the X barcode is not a
        ' product.
        Assert.Equal({strR2}, dsNot.Tables("PDXX").Select("商品条码 like '*" & strU & "'").Select(Function(r) CStr(r("操作ID"))))

        '一行的库存调整失败(库存变动拒绝该商品): 盘点保留, 再次更新时补上
        Assert.Equal(1, sBiz.bizPdxxAddSppdRow(New dsSpxx, dsPd, "F" & strU, "4").iReturn)
        Dim db As clsTDb = LocalDb(dbType)
        ' The two statements use SQLite and MySQL/MariaDB trigger syntax, one for each back end
        ' the dbType selects here. Both reject any stock change for R2.
        db.ExecuteSql(If(dbType = EnumDbType.DbTypeAccess, "create trigger t_reject before insert on 库存变动 when new.商品操作ID='" & strR2 & "' begin select raise(abort, 'reject'); end",
                                    "create trigger t_reject before insert on 库存变动 for each row if new.商品操作ID='" & strR2 & "' then signal sqlstate '45000'; end if"))
        ' The first update moves R1 from 10 to 8, but R2's change is rejected, so R2 stays at 5
        ' and its count is kept. After the trigger is dropped, a second update sets R2 to 4,
        ' leaves R1 at 8 without applying it twice, and empties the stocktake table.
        Assert.True(sBiz.bizPdxxUpdateKcxxByPdResult(dsPd) > 0)
        db.ExecuteSql("drop trigger t_reject")
        Assert.Equal({8D, 5D}, {sSpxx.GetCurKcslBySpczid(strR1), sSpxx.GetCurKcslBySpczid(strR2)})
        Assert.True(sBiz.bizPdxxUpdateKcxxByPdResult(dsPd) > 0)
        Assert.Equal({8D, 4D}, {sSpxx.GetCurKcslBySpczid(strR1), sSpxx.GetCurKcslBySpczid(strR2)})
        Assert.Equal(0, sSpxx.GetLocalPdxx(New DataSet).Tables("PDXX").Rows.Count)
    End Sub

    '手机盘点数据发到VV服务器, 读回, 选中的行从表格移到本地盘点并从服务器删除
    <Fact>
    Public Sub MobileStocktake()
        Dim sBiz As clsTBizSpxx = BizAccess
        Dim strVVId As String = SignedIn(sBiz)
        Dim strU As String = ID("")
        NewSp(sBiz, "G" & strU, "")
        ' Only "G" & strU is a real product; "H" & strU is sent as a count with no matching
        ' product.
        Assert.Equal(1, sBiz.bizMobileSetMobilePdData("G" & strU, 7))
        Assert.Equal(1, sBiz.bizMobileSetMobilePdData("H" & strU, 3))
        Dim ds As New dsPdxx
        Assert.Equal(2, sBiz.bizMobileGetMobilePdData(ds))

        Dim grid As DataGridView = GridOf(ds.PDXX, True)
        For Each row As DataGridViewRow In grid.Rows
            ' Ticks the selection column only on the G row, so only that count is moved.
            row.Cells("colSelect").Value = (CStr(row.Cells("SPTM").Value) = "G" & strU)
        Next
        Assert.Equal(1, sBiz.bizYdpdDownloadMobilePdData(grid))
        ' The moved row is marked Deleted in the grid's table, and only H stays. The server keeps
        ' H's 3 for this user, and the local stocktake holds G at 7.
        Assert.Equal("H" & strU, ds.PDXX.Rows.Cast(Of DataRow).Single(Function(r) r.RowState <> DataRowState.Deleted)("SPTM"))
        Assert.Equal(3D, CDec(VVServer().ExecuteScalar("select sum(PDSL) from PDXX where CZY=@p0", strVVId)))
        Assert.Equal(7.0, CDbl(sBiz.sSpxxMod.sSpxx.GetLocalPdxx(New DataSet).Tables(0).Select("商品条码='G" & strU & "'")(0)("实盘数量")))
    End Sub

    '新行的默认值, 增加, 修改, 查询, 积分兑换(不足时拒绝), 删除
    <Theory>
    <InlineData(EnumDbType.DbTypeAccess)>
    <InlineData(EnumDbType.DbTypeSqlServer)>
    Public Sub MembersAndPoints(ByVal dbType As EnumDbType)
        Dim sBiz As clsTBizSpxx = Biz(dbType)
        SignedIn(sBiz)
        Dim strCard As String = ID("HY")
        Assert.Equal(1, sBiz.bizHyxxAddNewRow(strCard, "张三", "", "", "", "", Today, Today.AddYears(1), True, "").iReturn)
        Dim ds As New dsHyxx
        Assert.Equal(1, sBiz.bizHyxxQryRow(strCard, ds))
        Dim strCzid As String = ds.HYXX(0).CZID
        '新行(不改已有的行): 今天起十年, 启用
        Dim bs As New BindingSource(ds, "HYXX")
        'Mono的AddNew不像.NET那样把Position移到新行
        AddHandler bs.ListChanged, Sub(o, e) If e.ListChangedType = System.ComponentModel.ListChangedType.ItemAdded Then bs.Position = e.NewIndex
        ' The handler moves Position to the new row, so bs.Current is the new row on both
        ' runtimes. The expected defaults are start today, end in ten years, enabled, and the
        ' stored member keeps its name.
        Assert.Equal(1, sBiz.bizSetHyxxNewRowDefaultValue(bs))
        Dim rowNew As dsHyxx.HYXXRow = DirectCast(DirectCast(bs.Current, DataRowView).Row, dsHyxx.HYXXRow)
        Assert.Equal({Today, Today.AddYears(10), True, "张三"}, {rowNew.STARTDATE, rowNew.ENDDATE, rowNew.USESTATE, ds.HYXX(0).NAME})
        ' Cancels the pending new row, so later queries and edits see only the saved member.
        bs.CancelEdit()

        ' Editing the member keeps its CZID.
        Assert.Equal(1, sBiz.bizHyxxModiRow(ds.HYXX(0), strCard, "李四", "", "", "", "", Today, Today.AddYears(2), True, "").iReturn)
        Assert.Equal(1, sBiz.bizHyxxQryRow(strCard, ds))
        Assert.Equal({strCzid, "李四"}, {ds.HYXX(0).CZID, ds.HYXX(0).NAME})
        '修改后保存失败(MariaDB上地址超过255个字): 原来的会员还在
        If dbType = EnumDbType.DbTypeSqlServer Then
            Assert.Equal(-1, sBiz.bizHyxxModiRow(ds.HYXX(0), strCard, "王五", "", "", "", "", Today, Today.AddYears(2), True, New String("址"c, 300)).iReturn)
            Assert.Equal(1, sBiz.bizHyxxQryRow(strCard, ds))
            Assert.Equal("李四", ds.HYXX(0).NAME)
        End If

        '购物得100分; 兑换150不足被拒, 兑换100(正好)可以
        sBiz.sSpxxMod.sSpxx.InsertHyjf(Cols(New dsHyjf().HYJF.NewHYJFRow, "HYID", strCard, "USEDSCORE", 100), True)
        Assert.Equal(0, sBiz.bizHyxxUseJfxx(New dsHyjf, strCard, "150", "100", "").iReturn)
        Assert.Equal(1, sBiz.bizHyxxUseJfxx(New dsHyjf, strCard, "100", "100", "").iReturn)
        sBiz.bizHyxxQryRow(strCard, ds)
        Assert.Equal({0D, 100D}, {ds.HYXX(0).SCORE, ds.HYXX(0).USEDSCORE})

        ' MsgBoxResult.Yes stands for the user's confirmation. After the delete, the query for the
        ' card returns 0.
        Assert.Equal(1, sBiz.bizHyxxDeleteRow(ds.HYXX(0), MsgBoxResult.Yes, ds).iReturn)
        Assert.Equal(0, sBiz.bizHyxxQryRow(strCard, ds))
    End Sub
End Class
