Imports bizSpxx.pub
Imports PCLASS_B001.pub

'start the business layer for each database kind; create, check and repair the database
<Collection("biz")>
Public Class BizStartTests

    ''' <summary>
    ''' Runs once per database kind, each time against the instance the fixture already started.
    ''' </summary>
    <Theory>
    <InlineData(EnumDbType.DbTypeAccess)>
    <InlineData(EnumDbType.DbTypeSqlServer)>
    <InlineData(EnumDbType.DbTypeWserver)>
    Public Sub StartsOnEachDatabaseKind(ByVal dbType As EnumDbType)
        Dim sBiz As clsTBizSpxx = Biz(dbType)
        Assert.True(sBiz.bizIsDbConnectReady())
        ' The settings object returned must be the very instance held by sSpxxMod, not another
        ' one.
        Assert.True(sBiz.bizInitLocalCsbAndDb() Is sBiz.sSpxxMod.sCsb)
        '数据库已由bizDbDataCreateDb建好, 它写入的设置可以读回
        Assert.Equal("20120606", sBiz.sSpxxMod.sCsb.GetGlobalParaMemo("DBDATETIME"))
        Assert.True(sBiz.sUserMod.sVVUser.IsDbReadyCount > 0)
    End Sub

    <Fact>
    Public Sub CreatesChecksAndRepairsTheDatabase()
        Dim sBiz As clsTBizSpxx = BizAccess
        ' The database already exists from StartBiz, so creating it again returns 0.
        Assert.Equal(0, sBiz.bizDbDataCreateDb())
        Assert.Equal(1, sBiz.bizDbDataCheckDbIsRight())
        ' The repair below must succeed, or HYJF would stay missing for every later test that
        ' shares this instance.
        LocalDb().ExecuteSql("drop table HYJF")
        Assert.Equal(0, sBiz.bizDbDataCheckDbIsRight())
        Assert.Equal(1, sBiz.bizDbDataReRepairDb())
        Assert.Equal(1, sBiz.bizDbDataCheckDbIsRight())
    End Sub
End Class
