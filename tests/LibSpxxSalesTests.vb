Imports PCLASS_B001.pub
Imports libSpxx

'libSpxx销售部分: 销售单整单保存、销售和退货的库存、排队的SQL
Public Class LibSpxxSalesTests

    '新的数据库 (TestEnv.NewSpxx) 和两个商品SP1, SP2: 售价10, 进价6
    Private Shared Function NewShop(ByVal strEngine As String, ByRef db As clsTDb) As clsTSpxx
        ' db is filled by NewSpxx through ByRef, so the tests can also run SQL on it directly.
        Dim sSpxx As clsTSpxx = NewSpxx(strEngine, db)
        For Each strCzid As String In {"SP1", "SP2"}
            ' Two goods, SP1 and SP2, with barcodes 690SP1 and 690SP2, sale price 10 and purchase
            ' price 6, inserted through the positional parameters @p0 to @p2.
            db.ExecuteSql("insert into 商品信息 (操作ID, 商品条码, 商品名称, 预设售价, 预设进价) values (@p0, @p1, @p2, 10, 6)", strCzid, "690" & strCzid, "名称" & strCzid)
        Next
        Return sSpxx
    End Function

    '一张销售单: 每个(商品操作ID, 数量)一行, 单价10
    Private Shared Function NewSale(ByVal strCzid As String, ByVal ParamArray lines() As Object) As dsSpxs
        Dim ds As New dsSpxs
        Dim rowHead As dsSpxs.POS销售单Row = ds.POS销售单.NewPOS销售单Row
        rowHead.操作ID = strCzid
        rowHead.应付金额 = 0
        rowHead.实付金额 = 0
        rowHead.操作时间 = Now
        rowHead.VV_ID = "1001"
        ds.POS销售单.AddPOS销售单Row(rowHead)
        ' lines is read in pairs of goods ID and quantity: ("SP1", 2, "BAD", 1) gives the rows
        ' XSPXSD10 and XSPXSD12, since i steps 0, 2.
        For i As Integer = 0 To lines.Length - 1 Step 2
            Dim row As dsSpxs.POS销售商品Row = ds.POS销售商品.NewPOS销售商品Row
            row.操作ID = "XSP" & strCzid & i
            row.商品操作ID = CStr(lines(i))
            row.商品名称 = "名称" & CStr(lines(i))
            row.销售单价 = 10
            row.折后金额 = 10
            row.打折率 = 1
            row.销售数量 = CDbl(lines(i + 1))
            ' The line total is 10 per unit times the quantity, so a quantity of 2 gives 20.
            row.销售总金额 = 10 * CDec(lines(i + 1))
            ' The lines start out marked parked; after saving, the rows are expected under the
            ' head's ID, as the count by 销售操作ID='XSD2' shows.
            row.销售操作ID = "parked"
            row.操作员 = "1001"
            row.操作时间 = Now
            ds.POS销售商品.AddPOS销售商品Row(row)
        Next
        Return ds
    End Function

    '一行出错(触发器拒绝商品BAD)时单头、其它行和库存都不保存
    <Theory>
    <InlineData("sqlite")>
    <InlineData("mariadb")>
    Public Sub SaleIsStoredWholeOrNotAtAll(ByVal strEngine As String)
        Dim db As clsTDb = Nothing
        Dim sSpxx As clsTSpxx = NewShop(strEngine, db)
        ' The trigger text depends on the engine: IsMdb selects the SQLite form with raise(abort),
        ' any other engine the MariaDB form with signal sqlstate.
        If db.IsMdb Then
            db.ExecuteSql("create trigger t_bad before insert on POS销售商品 when new.商品操作ID='BAD' begin select raise(abort, 'bad'); end")
        Else
            db.ExecuteSql("create trigger t_bad before insert on POS销售商品 for each row begin if new.商品操作ID='BAD' then signal sqlstate '45000'; end if; end")
        End If
        ' A negative result means the save failed; all four tables must then be empty, so the
        ' head, the SP1 line and the stock change are expected to go back together.
        Assert.True(sSpxx.InsertSpxs(NewSale("XSD1", "SP1", 2, "BAD", 1)) < 0)
        For Each strTable As String In {"POS销售单", "POS销售商品", "库存变动", "库存信息"}
            Assert.Equal(0, CInt(db.ExecuteScalar("select count(*) from " & strTable)))
        Next
        ' A sale without BAD then saves with both lines, so the failed attempt blocks nothing
        ' later.
        Assert.True(sSpxx.InsertSpxs(NewSale("XSD2", "SP1", 2, "SP2", 1)) > 0)
        Assert.Equal(2, CInt(db.ExecuteScalar("select count(*) from POS销售商品 where 销售操作ID='XSD2'")))
    End Sub

    '销售出库, 退货入库并存为负数
    <Theory>
    <InlineData("sqlite")>
    <InlineData("mariadb")>
    Public Sub StockAfterSaleAndRefund(ByVal strEngine As String)
        Dim db As clsTDb = Nothing
        Dim sSpxx As clsTSpxx = NewShop(strEngine, db)
        ' The stock starts at 10 through a purchase movement; the sale of 3 leaves 7.
        Assert.Equal(1, sSpxx.AddKcsl(EnumKcbdType.采购入库, "1001", "SP1", 10, 6))
        sSpxx.InsertSpxs(NewSale("XSD1", "SP1", 3))
        Assert.Equal(7D, sSpxx.GetCurKcslBySpczid("SP1"))
        Dim dsTh As dsSpxs = NewSale("XSD2", "SP1", 2)
        ' The refund head carries -20; InsertSpth is expected to add the 2 units back (7 + 2 = 9)
        ' and to store the line quantity and total as -2 and -20.
        dsTh.POS销售单(0).应付金额 = -20
        sSpxx.InsertSpth(dsTh)
        Assert.Equal(9D, sSpxx.GetCurKcslBySpczid("SP1"))
        Assert.Equal(-2D, CDec(db.ExecuteScalar("select sum(销售数量) from POS销售商品 where 销售操作ID='XSD2'")))
        Assert.Equal(-20D, CDec(db.ExecuteScalar("select sum(销售总金额) from POS销售商品 where 销售操作ID='XSD2'")))
    End Sub

    '排队的SQL: 本地不执行, 取出, 标为已执行后不再取出, 然后删除
    <Fact>
    Public Sub QueuedSqlRound()
        Dim db As clsTDb = Nothing
        Dim sSpxx As clsTSpxx = NewSpxx("sqlite", db)
        ' The queued statement is only stored as text, here one whose procedure the SQLite file
        ' does not hold.
        Assert.Equal(1, sSpxx.InsertDbSql("execute SP_ADD_GRADE_N 1001,1"))
        Dim ds As DataSet = sSpxx.GetDbSQLDs(New DataSet)
        Assert.Equal("execute SP_ADD_GRADE_N 1001,1", CStr(ds.Tables(0).Rows(0)("SQLTEXT")))
        ' Marking the fetched set as executed changes one row; afterwards GetDbSQLDs returns
        ' nothing, and DelDbSqlOldData removes that one executed row.
        Assert.Equal(1, sSpxx.UpdateDbSql_ExNetSql(ds))
        Assert.Equal(0, sSpxx.GetDbSQLDs(ds).Tables(0).Rows.Count)
        Assert.Equal(1, sSpxx.DelDbSqlOldData())
    End Sub
End Class
