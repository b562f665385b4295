Imports bizSpxx.pub
Imports PCLASS_B001.pub

'J01 start the business layer for each database kind; J02 create, check and repair the database
<Collection("biz")>
Public Class BizStartTests

    <Theory>
    <InlineData(1)>
    <InlineData(2)>
    <InlineData(3)>
    Public Sub J01_StartsOnEachDatabaseKind(ByVal iKind As Integer)
        Dim sBiz As clsTBizSpxx = Biz(iKind)
        Assert.True(sBiz.bizIsDbConnectReady())
        Assert.True(sBiz.bizInitLocalCsbAndDb() Is sBiz.sSpxxMod.sCsb)
        '数据库已由bizDbDataCreateDb建好, 它写入的设置可以读回
        Assert.Equal("20120606", sBiz.sSpxxMod.sCsb.GetGlobalParaMemo("DBDATETIME"))
        Assert.True(sBiz.sUserMod.sVVUser.IsDbReadyCount > 0)
    End Sub

    <Fact>
    Public Sub J02_CreatesChecksAndRepairsTheDatabase()
        Dim sBiz As clsTBizSpxx = BizAccess
        Assert.Equal(0, sBiz.bizDbDataCreateDb())
        Assert.Equal(1, sBiz.bizDbDataCheckDbIsRight())
        LocalDb().ExecuteSql("drop table HYJF")
        Assert.Equal(0, sBiz.bizDbDataCheckDbIsRight())
        Assert.Equal(1, sBiz.bizDbDataReRepairDb())
        Assert.Equal(1, sBiz.bizDbDataCheckDbIsRight())
    End Sub
End Class
