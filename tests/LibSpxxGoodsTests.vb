Imports PCLASS_B001.pub
Imports libSpxx

'Stock after purchases, returns and stocktake of clsTSpxx on SQLite and MariaDB; where-fragments
Public Class LibSpxxGoodsTests
    ''' <summary>
    ''' The one goods item: NewSpxxRow derives its barcode from this ID, and every purchase row from
    ''' NewSpcgRow points at it.
    ''' </summary>
    Private Const SP_CZID As String = "311000000000000001"

    Private Shared Function NewSpxxRow(ByVal strCzid As String, ByVal strName As String) As dsSpxx.商品信息Row
        Dim row As dsSpxx.商品信息Row = New dsSpxx().商品信息.New商品信息Row()
        row.操作ID = strCzid
        ' The barcode is 69 followed by the ID from index 7 onward, e.g. 311000000000000001 gives
        ' 69 plus 00000000001, which is 6900000000001.
        row.商品条码 = "69" & strCzid.Substring(7)
        row.商品名称 = strName
        row.所属类别 = "饮料"
        row.预设售价 = 3.5D
        Return row
    End Function

    Private Shared Function NewSpcgRow(ByVal iSl As Integer) As dsSpcg.商品采购Row
        Dim row As dsSpcg.商品采购Row = New dsSpcg().商品采购.New商品采购Row()
        ' Each purchase row gets its own operation ID with prefix 311, so repeated purchases of
        ' the same item do not share an ID.
        row.操作ID = New clsTComm().GetCZID("311")
        row.商品操作ID = SP_CZID
        row.数量 = iSl
        row.参考进价 = 2.2D
        row.操作员 = "1001"
        row.操作时间 = Now
        Return row
    End Function

    <Theory>
    <InlineData("sqlite")>
    <InlineData("mariadb")>
    Public Sub StockFollowsPurchasesReturnsAndStocktake(ByVal strEngine As String)
        Dim db As clsTDb = Nothing
        Dim sSpxx As clsTSpxx = NewSpxx(strEngine, db)
        Assert.Equal(1, sSpxx.InsertLocalSpxxByRow(NewSpxxRow(SP_CZID, "可口可乐")))
        Assert.Equal(0D, sSpxx.GetCurKcslBySpczid(SP_CZID))

        '采购5, 再次确定改为3(前一条冲回), 退货1
        Assert.Equal(1, sSpxx.InsertLocalSpcgByRow(NewSpcgRow(5)))
        Assert.Equal(5D, sSpxx.GetCurKcslBySpczid(SP_CZID))
        ' The purchase of 5 is deleted by goods ID (one row) before the purchase of 3 is entered;
        ' the movement list below is expected to show it as 5 followed by -5.
        Assert.Equal(1, sSpxx.DeleteLocalSpcgBySpCzid(SP_CZID))
        Assert.Equal(1, sSpxx.InsertLocalSpcgByRow(NewSpcgRow(3)))
        ' The return is stored with a negative quantity, so the stock becomes 3 + (-1) = 2.
        Assert.Equal(1, sSpxx.InsertLocalSpcgThByRow(NewSpcgRow(-1)))
        Assert.Equal(2D, sSpxx.GetCurKcslBySpczid(SP_CZID))
        ' The last purchase price is the 2.2 that every row from NewSpcgRow carries.
        Assert.Equal(2.2D, sSpxx.GetLocalSpcgLastPriceBySpCzid(SP_CZID))

        '盘点: 同一条码数了两次(4 + 3.5), 按盈亏数量调整库存 (如bizPdxxUpdateKcxxByPdResult)
        For Each dSl As Decimal In {4D, 3.5D}
            Dim rowPd As dsPdxx.PDXXRow = New dsPdxx().PDXX.NewPDXXRow()
            rowPd.CZY = "1001"
            ' The stocktake uses the same barcode rule, read from a throwaway goods row that is
            ' never stored.
            rowPd.SPTM = NewSpxxRow(SP_CZID, "").商品条码
            rowPd.PDSL = dSl
            rowPd.PDDATE = Now
            Assert.Equal(1, sSpxx.InsertPdxx(rowPd))
        Next
        Dim dtPd As DataTable = sSpxx.GetLocalPdxx(New DataSet).Tables("PDXX")
        ' Both counts of one barcode are summed into one line: 4 + 3.5 = 7.5 counted against a
        ' book stock of 2.
        Assert.Equal(7.5, CDbl(dtPd.Rows(0)("实盘数量")))
        Assert.Equal(2.0, CDbl(dtPd.Rows(0)("帐面数量")))
        For Each row As DataRow In sSpxx.GetLocalPdxx2Kcxx(New DataSet).Tables(0).Rows
            ' Each profit/loss row is applied as a 盘点调整 movement of its 盈亏数量, here 7.5 - 2 = 5.5,
            ' so the stock becomes 7.5.
            Assert.Equal(1, sSpxx.AddKcsl(EnumKcbdType.盘点调整, "1001", row.Item("操作ID"), row.Item("盈亏数量"), row.Item("预设售价")))
        Next
        sSpxx.TruncateLocalPdxx()
        Assert.Equal(7.5D, sSpxx.GetCurKcslBySpczid(SP_CZID))

        '变动明细前后相接: 每次的原有库存是上一次变动后的库存
        Dim dtKc As DataTable = sSpxx.GetQryKcxxDetail(New DataSet, sSpxx.getKcxxDetailSql("", "", "", "1001")).Tables("库存信息")
        ' The movements in order: purchase 5, its reversal -5, purchase 3, return -1, stocktake
        ' 5.5.
        Assert.Equal({5D, -5D, 3D, -1D, 5.5D}, dtKc.Rows.Cast(Of DataRow).Select(Function(r) CDec(r("变动数量"))).ToArray())
        For i As Integer = 1 To dtKc.Rows.Count - 1
            ' Each row's 原有库存 must equal the previous row's 库存数量, so the chain runs 0 → 5 → 0 → 3
            ' → 2 → 7.5.
            Assert.Equal(CDec(dtKc.Rows(i - 1)("库存数量")), CDec(dtKc.Rows(i)("原有库存")))
        Next
        Assert.Equal(CInt(EnumKcbdType.盘点调整), CInt(dtKc.Rows(4)("变动原因")))
    End Sub

    '调用者的条件有的以and开头, 有的没有
    <Fact>
    Public Sub WhereFragmentsWorkWithAndWithoutLeadingAnd()
        Dim db As clsTDb = Nothing
        Dim sSpxx As clsTSpxx = NewSpxx("sqlite", db)
        sSpxx.InsertLocalSpxxByRow(NewSpxxRow(SP_CZID, "可口可乐"))
        Dim rowOther As dsSpxx.商品信息Row = NewSpxxRow("311000000000000002", "毛巾")
        rowOther.所属类别 = "日用"
        sSpxx.InsertLocalSpxxByRow(rowOther)
        ' A condition without a leading and, and in the next call one with it, are both expected
        ' to find only the 饮料 item.
        Assert.Equal(SP_CZID, sSpxx.GetQryLocalSpxx(New dsSpxx, " 所属类别='饮料'").商品信息(0).操作ID)
        Assert.Single(sSpxx.GetLocalSpxxTopN(New dsSpxx, " and 所属类别='饮料'", 10).商品信息)
        sSpxx.AddKcsl(EnumKcbdType.入库, "1001", SP_CZID, 1, 0)
        ' The range covers today from 00:00:00 to 23:59:00 in yyyy-MM-dd form, around the stock
        ' movement just added.
        Dim strDates As String = "(a.操作时间 between '" & Today.ToString("yyyy-MM-dd") & " 00:00:00' and '" & Today.ToString("yyyy-MM-dd") & " 23:59:00')"
        ' The same range is passed with and without a leading and; both forms are expected to
        ' return the single stock row.
        Assert.Single(sSpxx.GetQryKcxxAndSpxx(New dsKcxx, " and " & strDates & " ").Tables("库存信息").Rows)
        Assert.Single(sSpxx.GetQryKcxxAndSpxx(New dsKcxx, strDates).Tables("库存信息").Rows)
    End Sub
End Class
