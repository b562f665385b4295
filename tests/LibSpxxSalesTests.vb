Imports PCLASS_B001.pub
Imports libSpxx

'libSpxx销售部分: 销售单整单保存、销售和退货的库存、两种where写法、排队的SQL、会员积分
Public Class LibSpxxSalesTests

    '新建数据库(SQLite文件或MariaDB)并用clsTSpxx的定义建好表和视图
    Private Shared Function NewSpxx(ByVal strEngine As String, ByRef db As clsTDb) As clsTSpxx
        If strEngine = "mdb" Then
            Dim strFile As String = Path.Combine(Path.GetTempPath(), "sales-" & Guid.NewGuid().ToString("N") & ".mdb")
            File.WriteAllBytes(strFile, New Byte() {})
            Dim mdb As New clsTMdb
            mdb.ConnToAccess(strFile, "admin", "")
            db = mdb
        Else
            CreateDatabase("sales_test")
            Dim sql As New clsTSql
            sql.ConnToSQLServer(MariaDbConnString("sales_test"))
            db = sql
        End If
        Dim sSpxx As New clsTSpxx
        sSpxx.initSpxx(If(db.IsMdb, EnumDbType.DbTypeAccess, EnumDbType.DbTypeSqlServer), db)
        sSpxx.CheckTableAndColumnsByDefine()
        sSpxx.CreateOrAlterView()
        sSpxx.gVvUserId = "1001"
        For Each strCzid As String In {"SP1", "SP2"}
            db.ExecuteSql("insert into 商品信息 (操作ID, 商品条码, 商品名称, 预设售价, 预设进价) values (@p0, @p1, @p2, 10, 6)", strCzid, "690" & strCzid, "名称" & strCzid)
        Next
        Return sSpxx
    End Function

    '一张销售单: 每个(商品操作ID, 数量)一行, 单价10
    Private Shared Function NewSale(ByVal strCzid As String, ByVal dtTime As Date, ByVal ParamArray lines() As Object) As dsSpxs
        Dim ds As New dsSpxs
        Dim rowHead As dsSpxs.POS销售单Row = ds.POS销售单.NewPOS销售单Row
        rowHead.操作ID = strCzid
        rowHead.应付金额 = 0
        rowHead.实付金额 = 0
        rowHead.操作时间 = dtTime
        rowHead.VV_ID = "1001"
        ds.POS销售单.AddPOS销售单Row(rowHead)
        For i As Integer = 0 To lines.Length - 1 Step 2
            Dim row As dsSpxs.POS销售商品Row = ds.POS销售商品.NewPOS销售商品Row
            row.操作ID = "XSP" & strCzid & i
            row.商品操作ID = CStr(lines(i))
            row.商品名称 = "名称" & CStr(lines(i))
            row.销售单价 = 10
            row.折后金额 = 10
            row.打折率 = 1
            row.销售数量 = CDbl(lines(i + 1))
            row.销售总金额 = 10 * CDec(lines(i + 1))
            row.销售操作ID = "parked"
            row.操作员 = "1001"
            row.操作时间 = dtTime
            ds.POS销售商品.AddPOS销售商品Row(row)
        Next
        Return ds
    End Function

    '一行出错(触发器拒绝商品BAD)时单头、其它行和库存都不保存
    <Theory>
    <InlineData("mdb")>
    <InlineData("sql")>
    Public Sub SaleIsStoredWholeOrNotAtAll(ByVal strEngine As String)
        Dim db As clsTDb = Nothing
        Dim sSpxx As clsTSpxx = NewSpxx(strEngine, db)
        If db.IsMdb Then
            db.ExecuteSql("create trigger t_bad before insert on POS销售商品 when new.商品操作ID='BAD' begin select raise(abort, 'bad'); end")
        Else
            db.ExecuteSql("create trigger t_bad before insert on POS销售商品 for each row begin if new.商品操作ID='BAD' then signal sqlstate '45000'; end if; end")
        End If
        Assert.True(sSpxx.InsertSpxs(NewSale("XSD1", Now, "SP1", 2, "BAD", 1)) < 0)
        For Each strTable As String In {"POS销售单", "POS销售商品", "库存变动", "库存信息"}
            Assert.Equal(0, CInt(db.ExecuteScalar("select count(*) from " & strTable)))
        Next
        Assert.True(sSpxx.InsertSpxs(NewSale("XSD2", Now, "SP1", 2, "SP2", 1)) > 0)
        Assert.Equal(2, CInt(db.ExecuteScalar("select count(*) from POS销售商品 where 销售操作ID='XSD2'")))
    End Sub

    '销售出库, 退货入库并存为负数
    <Theory>
    <InlineData("mdb")>
    <InlineData("sql")>
    Public Sub StockAfterSaleAndRefund(ByVal strEngine As String)
        Dim db As clsTDb = Nothing
        Dim sSpxx As clsTSpxx = NewSpxx(strEngine, db)
        Assert.Equal(1, sSpxx.AddKcsl(EnumKcbdType.采购入库, "1001", "SP1", 10, 6))
        sSpxx.InsertSpxs(NewSale("XSD1", Now, "SP1", 3))
        Assert.Equal(7D, sSpxx.GetCurKcslBySpczid("SP1"))
        Dim dsTh As dsSpxs = NewSale("XSD2", Now, "SP1", 2)
        dsTh.POS销售单(0).应付金额 = -20
        sSpxx.InsertSpth(dsTh)
        Assert.Equal(9D, sSpxx.GetCurKcslBySpczid("SP1"))
        Assert.Equal(-2D, CDec(db.ExecuteScalar("select sum(销售数量) from POS销售商品 where 销售操作ID='XSD2'")))
        Assert.Equal(-20D, CDec(db.ExecuteScalar("select sum(销售总金额) from POS销售商品 where 销售操作ID='XSD2'")))
    End Sub

    '销售查询的条件: getSearchSql的" and (a.…)"和getSearchSpxsSql的"(a.…) and (c.…)"
    <Fact>
    Public Sub SalesQueryTakesBothWhereForms()
        Dim db As clsTDb = Nothing
        Dim sSpxx As clsTSpxx = NewSpxx("mdb", db)
        sSpxx.InsertSpxs(NewSale("XSD1", #2024-03-01 10:00:00#, "SP1", 1, "SP2", 2))
        sSpxx.InsertSpxs(NewSale("XSD2", #2024-03-05 10:00:00#, "SP1", 4))
        Dim ds As New DataSet
        sSpxx.GetQrySpxs(ds, " and (a.操作时间 between #2024-03-01 00:00:00# and #2024-03-02 23:59:00#) ", False)
        Assert.Equal(2, ds.Tables("POS销售商品").Rows.Count)
        sSpxx.GetQrySpxs(ds, "(a.操作时间 between '2024-03-01' and '2024-03-31 23:59') and (c.商品条码 ='690SP1')", True)
        Assert.Equal(5.0, CDbl(ds.Tables(0).Compute("sum(销售数量)", "")))
        sSpxx.GetQryPosSpxs(ds, " and (a.操作时间 between '2024-03-01 00:00:00' and '2024-03-31 23:59:00') ", True)
        Assert.Equal(50D, CDec(ds.Tables("POS销售商品").Compute("sum(商品金额)", "商品条码='690SP1'")))
    End Sub

    '排队的SQL: 本地不执行, 取出, 标为已执行后不再取出, 然后删除
    <Fact>
    Public Sub QueuedSqlRound()
        Dim db As clsTDb = Nothing
        Dim sSpxx As clsTSpxx = NewSpxx("mdb", db)
        Assert.Equal(1, sSpxx.InsertDbSql("execute SP_ADD_GRADE_N 1001,1"))
        Dim ds As DataSet = sSpxx.GetDbSQLDs(New DataSet)
        Assert.Equal("execute SP_ADD_GRADE_N 1001,1", CStr(ds.Tables(0).Rows(0)("SQLTEXT")))
        Assert.Equal(1, sSpxx.UpdateDbSql_ExNetSql(ds))
        Assert.Equal(0, sSpxx.GetDbSQLDs(ds).Tables(0).Rows.Count)
        Assert.Equal(1, sSpxx.DelDbSqlOldData())
    End Sub

    '购物积分加到会员SCORE, 兑换从SCORE减去并记入USEDSCORE
    <Fact>
    Public Sub PointsEarnedAndRedeemed()
        Dim db As clsTDb = Nothing
        Dim sSpxx As clsTSpxx = NewSpxx("mdb", db)
        Dim rowHy As dsHyxx.HYXXRow = New dsHyxx().HYXX.NewHYXXRow
        rowHy.CZID = "311HY1"
        rowHy.ID = "C1"
        rowHy.NAME = "张三"
        rowHy.SCORE = 0
        rowHy.USEDSCORE = 0
        Assert.Equal(1, sSpxx.InsertHyxx(rowHy))
        For Each bAdd As Boolean In {True, False}
            Dim rowJf As dsHyjf.HYJFRow = New dsHyjf().HYJF.NewHYJFRow
            rowJf.HYID = "C1"
            rowJf.CRDATE = Now
            rowJf.USEDSCORE = If(bAdd, 100, 30)
            Assert.Equal(1, sSpxx.InsertHyjf(rowJf, bAdd))
        Next
        Dim dsHy As dsHyxx = sSpxx.GetHyxx(New dsHyxx, " and (Name like '%张%') or (ID like '%张%')")
        Assert.Equal(70D, dsHy.HYXX(0).SCORE)
        Assert.Equal(30D, dsHy.HYXX(0).USEDSCORE)
    End Sub
End Class
