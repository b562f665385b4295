Imports PCLASS_B001.pub
Imports libSpxx

'The local schema of clsTSpxx on SQLite (Access kind) and MariaDB: created complete, upgraded, emptied
Public Class LibSpxxSchemaTests

    '与bizDbDataCreateDb相同的升级步骤
    Private Shared Function NewSchema(ByVal db As clsTDb) As clsTSpxx
        ' The steps run in a fixed order: indexes dropped, tables and columns checked, data
        ' seeded, views rebuilt, and indexes created last.
        Dim sSpxx As New clsTSpxx
        ' The Access kind is passed whichever engine is under db.
        sSpxx.initSpxx(EnumDbType.DbTypeAccess, db)
        sSpxx.DropTableIndex()
        sSpxx.CheckTableAndColumnsByDefine()
        sSpxx.InitTableData()
        sSpxx.CreateOrAlterView()
        sSpxx.CreateTableIndex()
        Return sSpxx
    End Function

    <Theory>
    <InlineData("sqlite")>
    <InlineData("mariadb")>
    Public Sub NewDatabaseIsCreatedCompleteAndViewIsRepaired(ByVal strEngine As String)
        Dim db As clsTDb = NewDb(strEngine)
        Dim sEmpty As New clsTSpxx
        sEmpty.initSpxx(EnumDbType.DbTypeAccess, db)
        ' On an empty database both checks count missing objects, so each is positive.
        Assert.True(sEmpty.CheckTableMissingByDefine > 0)
        Assert.True(sEmpty.CheckViewMissingByDefine > 0)

        Dim sSpxx As clsTSpxx = NewSchema(db)
        Assert.Equal(0, sSpxx.CheckTableMissingByDefine)
        Assert.Equal(0, sSpxx.CheckViewMissingByDefine)
        ' Once the schema is complete, a second check of tables and columns is expected to change
        ' nothing and return 0.
        Assert.Equal(0, sSpxx.CheckTableAndColumnsByDefine())
        ' Seeding is expected to add exactly one 参数表 row with type 商品类别 and name 零称类.
        Assert.Equal(1L, CLng(db.ExecuteScalar("select count(*) from 参数表 where CS_TypeName=@p0 and CS_ParaName=@p1", "商品类别", "零称类")))
        '字典只填一次; 联系人没有设置的标志为0
        Assert.Equal(0, sSpxx.InitTableData())
        ' The two dictionary tables together are expected to hold 43 rows, the same count after
        ' the second InitTableData.
        Assert.Equal(43L, CLng(db.ExecuteScalar("select (select count(*) from CNCITY) + (select count(*) from DICTBUSI)")))
        db.ExecuteSql("insert into VVINFO (VV_ID) values (1)")
        ' A VVINFO row given only VV_ID is expected to take defaults that fail the
        ' supplier/producer test and leave IS_STORE at 0.
        Assert.Equal(1L, CLng(db.ExecuteScalar("select count(*) from VVINFO where not(IS_SUPPLIER=1 or IS_PRODUCER=1) and IS_STORE=0")))

        '视图VW_SPXX_SPCG: 采购行及其商品名称, VV_ID为数字
        db.ExecuteSql("insert into 商品信息 (操作ID, 商品条码, 商品名称, 是否不积分, 操作时间) values (@p0, @p1, @p2, @p3, @p4)", "311000000000000001", "690001", "enc", True, Now)
        db.ExecuteSql("insert into 商品采购 (操作ID, 商品条码, 商品操作ID, 参考进价, 数量, 操作员, 操作时间) values (@p0, @p1, @p2, @p3, @p4, @p5, @p6)", _
                      "311000000000000002", "690001", "311000000000000001", 2.5D, 4, "1001", Now)
        Dim ds As New dsVwSpcg
        db.FillDataSet(ds, "VW_SPXX_SPCG", "select * from VW_SPXX_SPCG where 操作ID=@p0", "311000000000000002")
        Dim row As dsVwSpcg.VW_SPXX_SPCGRow = ds.VW_SPXX_SPCG(0)
        Assert.Equal("enc", row.商品名称)
        ' The view turns the operator text "1001" into the number 1001.
        Assert.Equal(1001D, row.VV_ID)
        ' 2.5 per unit times 4 units gives 10.
        Assert.Equal(10D, row.参考进价 * row.数量)
        Dim dsSpxx As New dsSpxx
        db.FillDataSet(dsSpxx, "商品信息", "select * from 商品信息")
        Assert.True(dsSpxx.商品信息(0).是否不积分)

        ' With only the view dropped, the view check counts 1 and the table check 0;
        ' CreateOrAlterView puts the view back.
        db.ExecuteSql("drop view VW_SPXX_SPCG")
        Assert.Equal(1, sSpxx.CheckViewMissingByDefine)
        Assert.Equal(0, sSpxx.CheckTableMissingByDefine)
        sSpxx.CreateOrAlterView()
        Assert.Equal(0, sSpxx.CheckViewMissingByDefine)
    End Sub

    <Theory>
    <InlineData("sqlite")>
    <InlineData("mariadb")>
    Public Sub TableWithMissingColumnsIsUpgradedKeepingRows(ByVal strEngine As String)
        Dim db As clsTDb = NewDb(strEngine)
        ' PDXX is created with just two columns and one row, standing in for an older table.
        db.ExecuteSql("create table PDXX (CZY varchar(50), SPTM varchar(50))")
        db.ExecuteSql("insert into PDXX (CZY, SPTM) values ('1001', '690001')")
        Dim sSpxx As New clsTSpxx
        sSpxx.initSpxx(EnumDbType.DbTypeAccess, db)
        ' The first call is expected to report 2 changes for the short table and a second call 0;
        ' the old row keeps its SPTM.
        Assert.Equal(2, sSpxx.CreateOrAlterTablePdxx())
        Assert.Equal(0, sSpxx.CreateOrAlterTablePdxx())

        ' The added columns take a decimal and a date with time, and both read back unchanged.
        db.ExecuteSql("update PDXX set PDSL=@p0, PDDATE=@p1", 3.5D, New Date(2024, 2, 1, 8, 30, 0))
        Dim ds As New dsPdxx
        db.FillDataSet(ds, "PDXX", "select * from PDXX")
        Assert.Equal("690001", ds.PDXX(0).SPTM)
        Assert.Equal(3.5D, ds.PDXX(0).PDSL)
        Assert.Equal(New Date(2024, 2, 1, 8, 30, 0), ds.PDXX(0).PDDATE)
    End Sub

    <Theory>
    <InlineData("sqlite")>
    <InlineData("mariadb")>
    Public Sub InitDatabaseEmptiesDataByGrade(ByVal strEngine As String)
        Dim db As clsTDb = NewDb(strEngine)
        Dim sSpxx As clsTSpxx = NewSchema(db)
        db.ExecuteSql("insert into 商品信息 (操作ID) values ('311000000000000001')")
        db.ExecuteSql("insert into POS销售单 (操作ID) values ('XSD0001')")
        db.ExecuteSql("insert into 库存信息 (商品操作ID, 库存数量) values ('311000000000000001', 5)")
        db.ExecuteSql("insert into 全局参数 (参数代码, 作用范围, 参数值) values ('DBDATETIME', '全部', '20120606')")

        ' Grade 1 is expected to empty sales and stock but keep the goods.
        Assert.True(sSpxx.InitDatabase(1) > 0)
        Assert.Equal(0L, CLng(db.ExecuteScalar("select count(*) from POS销售单")))
        Assert.Equal(0L, CLng(db.ExecuteScalar("select count(*) from 库存信息")))
        Assert.Equal(1L, CLng(db.ExecuteScalar("select count(*) from 商品信息")))

        ' Grade 2 also empties the goods, yet keeps the DBDATETIME value in 全局参数 and the seeded
        ' 零称类 row in 参数表.
        Assert.True(sSpxx.InitDatabase(2) > 0)
        Assert.Equal(0L, CLng(db.ExecuteScalar("select count(*) from 商品信息")))
        Assert.Equal("20120606", CStr(db.ExecuteScalar("select 参数值 from 全局参数 where 参数代码='DBDATETIME'")))
        Assert.Equal("零称类", CStr(db.ExecuteScalar("select CS_ParaName from 参数表")))
    End Sub
End Class
