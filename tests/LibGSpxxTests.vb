Imports PCLASS_B001.pub
Imports libUser
Imports libGSpxx

'libGSpxx (clsTGSpxx, clsTGCsb, dsVwSpxx) against the VV server's replacement (stubs/vvserver.sql)
Public Class LibGSpxxTests
    ''' <summary>
    ''' One server connection is shared by every test in the class. Each test uses fresh codes or
    ''' IDs, so their rows don't collide.
    ''' </summary>
    Private Shared ReadOnly sDb As clsTSql = VVServer()
    ''' <summary>
    ''' SetVVConnection must run before clsTVVReg is constructed. The helper keeps that order inside
    ''' the shared initializer.
    ''' </summary>
    Private Shared ReadOnly sVVReg As clsTVVReg = NewVVReg()

    Private Shared Function NewVVReg() As clsTVVReg
        SetVVConnection()
        Return New clsTVVReg
    End Function

    Private Shared Function NewGSpxx() As clsTGSpxx
        Dim sGSpxx As New clsTGSpxx
        ' Each test gets its own clsTGSpxx, initialised with the shared clsTVVReg.
        sGSpxx.initGSpxx(sVVReg)
        Return sGSpxx
    End Function

    '放入网上商品库的商品, 返回操作ID
    Private Shared Function PutRemoteSpxx(ByVal strSptm As String, ByVal strSplb As String) As String
        ' The 311-prefixed ID from GetCZID is unique, and the test later matches rows by it.
        Dim strCzid As String = New clsTComm().GetCZID("311")
        sDb.ExecuteSql("insert into SPXX (操作ID, 所属类别, 商品条码, 商品名称) values (@p0, @p1, @p2, @p3)", strCzid, strSplb, strSptm, "可乐")
        Return strCzid
    End Function

    <Fact>
    Public Sub CatalogueProductIsFoundByBarcodeAndIdAndCounted()
        Dim sGSpxx As clsTGSpxx = NewGSpxx()
        ' A fresh category keeps the category count down to the two rows this test inserts.
        Dim strSplb As String = "类" & NewCode()
        Dim strSptm As String = NewCode()
        Dim strCzid As String = PutRemoteSpxx(strSptm, strSplb)
        ' A second product in the same category with a longer barcode. The exact barcode filter
        ' must skip it, while the category filter counts it.
        PutRemoteSpxx(strSptm & "1", strSplb)

        ' The second argument is raw SQL condition text, so the quotes around the barcode are part
        ' of the filter.
        Dim ds As dsVwSpxx = sGSpxx.GetRemoteSpxx(New dsVwSpxx, "商品条码='" & strSptm & "'", 0)
        Assert.Equal(1, ds.VW_SPXX.Rows.Count)
        Assert.Equal(strCzid, ds.VW_SPXX(0).操作ID)
        Assert.Equal("可乐", ds.VW_SPXX(0).商品名称)
        Assert.True(ds.VW_SPXX(0).Is生产厂商Null)
        Assert.Equal(strSptm, sGSpxx.GetRemoteSpxx(New dsVwSpxx, "操作ID='" & strCzid & "'", 0).VW_SPXX(0).商品条码)

        ' 'x' matches no category. It only checks that an IN list with several values works.
        Dim strWhere As String = " 所属类别 in ('" & strSplb & "','x') "
        Assert.Equal(2, sGSpxx.GetRemoteSpxxCount(strWhere))
        Dim dsAll As New dsVwSpxx
        ' The rows returned for the dataset passed in are merged back into it, and the count must
        ' still be two.
        dsAll.Merge(sGSpxx.GetRemoteSpxx(dsAll, strWhere, 0))
        Assert.Equal(2, dsAll.VW_SPXX.Count)
        Assert.Equal(0, sGSpxx.GetRemoteSpxx(New dsVwSpxx, "商品条码='none'", 0).VW_SPXX.Rows.Count)
    End Sub

    <Fact>
    Public Sub LocalProductsNotInTheCatalogueAreUploaded()
        Dim sGSpxx As clsTGSpxx = NewGSpxx()
        Dim strOld As String = NewCode()
        Dim strNew As String = NewCode()
        PutRemoteSpxx(strOld, "饮料")
        Dim dsSptm As New DataSet
        dsSptm.Tables.Add("SPTM").Columns.Add("商品条码")
        dsSptm.Tables(0).Rows.Add(strOld)
        dsSptm.Tables(0).Rows.Add(strNew)
        ' Only barcodes the server catalogue lacks are kept: strOld was put there above, so strNew
        ' alone remains.
        dsSptm = sGSpxx.GetSptmNotInRemoteSpxx(dsSptm, "10001")
        Assert.Equal({strNew}, dsSptm.Tables(0).Rows.Cast(Of DataRow).Select(Function(r) CStr(r("商品条码"))).ToArray())

        Dim dsLocal As New libSpxx.dsSpxx
        Dim row As libSpxx.dsSpxx.商品信息Row = dsLocal.商品信息.New商品信息Row
        row.操作ID = New clsTComm().GetCZID("311") : row.商品条码 = strNew : row.商品名称 = "雪碧"
        ' VV_ID is set through the indexer rather than a typed property.
        row.预设售价 = 3.5D : row.操作时间 = Now : row("VV_ID") = "10001"
        dsLocal.商品信息.Add商品信息Row(row)
        Assert.Equal(1, sGSpxx.InsertLocalSpxxToRemote(dsLocal))
        Dim dsW As dsVwSpxx = sGSpxx.GetRemoteSpxx(New dsVwSpxx, "商品条码='" & strNew & "'", 0)
        Assert.Equal(row.操作ID, dsW.VW_SPXX(0).操作ID)
        Assert.Equal("雪碧", dsW.VW_SPXX(0).商品名称)
        Assert.Equal(3.5D, CDec(dsW.VW_SPXX(0)("预设售价")))
    End Sub

    <Fact>
    Public Sub QueuedSqlRunsOnTheServerAndFailedRowsAreLeftOut()
        Dim strCzid As String = New clsTComm().GetCZID("REG")
        ' The server assigns VV_ID, which is read back by the unique CZ_ID.
        sDb.ExecuteSql("insert into VVUSERS (CZ_ID, GRADE) values (@p0, 2)", strCzid)
        Dim strVV As String = CStr(sDb.ExecuteScalar("select VV_ID from VVUSERS where CZ_ID=@p0", strCzid))
        Dim ds As New DataSet
        Dim dt As DataTable = ds.Tables.Add("DBSQL")
        dt.Columns.Add("操作ID") : dt.Columns.Add("SQLTEXT")
        ' The grade procedure adds 1 to the user's grade of 2, so 3 is expected below.
        dt.Rows.Add("S1", "execute SP_ADD_GRADE_N " & strVV & ",1")
        dt.Rows.Add("S2", "execute SP_NOT_THERE 1")
        ' A row that fails makes the result negative. The row that succeeded has still run on the
        ' server.
        Assert.True(NewGSpxx().ExecuteDbSql_Net(ds) < 0)
        Assert.Equal(3, CInt(sDb.ExecuteScalar("select GRADE from VVUSERS where VV_ID=@p0", strVV)))
        ' The failed row S2 is left out of the table, and S1 stays.
        Assert.Equal({"S1"}, dt.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("操作ID"))).ToArray())
    End Sub

    <Fact>
    Public Sub RemoteStocktakeRowsRoundTrip()
        Dim sGSpxx As clsTGSpxx = NewGSpxx()
        ' A fresh code as the VV number keeps this test's stocktake rows apart from others.
        Dim strVV As String = NewCode()
        Assert.Equal(1, sGSpxx.InsertRemotePdxx("6901", 5, "CO1", strVV))
        Assert.Equal(1, sGSpxx.InsertRemotePdxx("6902", 7, "CO1", strVV))
        Dim ds As New libSpxx.dsPdxx
        Dim dsBack As libSpxx.dsPdxx = sGSpxx.GetRemotePdxx(ds, strVV)
        ' GetRemotePdxx fills the dataset it is given and returns that same dataset.
        Assert.Same(ds, dsBack)
        Assert.Equal(2, ds.PDXX.Rows.Count)
        Dim row As libSpxx.dsPdxx.PDXXRow = ds.PDXX.First(Function(r) r.SPTM = "6901")
        Assert.Equal(5D, row.PDSL)
        ' A row is deleted by its operator, barcode, quantity and date together.
        Assert.Equal(1, sGSpxx.DelRemotePdxx(row.CZY, row.SPTM, row.PDSL, row.PDDATE))
        ' The dataset is cleared first, so the reload shows only what is left on the server.
        ds.Clear()
        Assert.Equal({"6902"}, sGSpxx.GetRemotePdxx(ds, strVV).Tables("PDXX").Rows.Cast(Of DataRow).Select(Function(r) CStr(r("SPTM"))).ToArray())
    End Sub

    <Fact>
    Public Sub DefinesAndAdsReadBackAndAreEmptyWhenMissing()
        Dim sGCsb As New clsTGCsb
        ' Before init, lookups return an empty string and an empty list instead of failing.
        Assert.Equal("", sGCsb.GetRemoteGlobalDefine("MAILTO"))
        Assert.Empty(sGCsb.GetAdsHorDefine())
        sGCsb.init(sVVReg)
        ' Calling init a second time is accepted.
        sGCsb.init(sVVReg)

        Dim strKey As String = New clsTComm().GetCZID("K")
        sDb.ExecuteSql("insert into GLOBALDEFINE (NAME, VALUE) values (@p0, 'a@shopnet.example'), (@p1, '1')", strKey, strKey & "B")
        sDb.ExecuteSql("insert into DBCONNECTDEFINE (NAME, VALUE) values (@p0, 'ENC-CONN')", strKey)
        ' ADSDEFINE is emptied so that only the three ads below exist.
        sDb.ExecuteSql("delete from ADSDEFINE")
        ' The HOR rows are inserted out of order. They must come back sorted by SORTNO, the sort-1
        ' ad before the sort-2 ad.
        sDb.ExecuteSql("insert into ADSDEFINE (ADTYPE, URL, SORTNO) values ('HOR', 'http://h2', 2), ('HOR', 'http://h1', 1), ('VER', 'http://v1', 1)")
        Assert.Equal("a@shopnet.example", sGCsb.GetRemoteGlobalDefine(strKey))
        Assert.Equal("", sGCsb.GetRemoteGlobalDefine(strKey & "X"))
        ' The stored value '1' reads as True. A missing name reads as False.
        Assert.True(sGCsb.GetRemoteGlobalDefineBool(strKey & "B"))
        Assert.False(sGCsb.GetRemoteGlobalDefineBool(strKey & "X"))
        Assert.Equal("ENC-CONN", sGCsb.GetDbConnectDefine(strKey))
        Assert.Equal("", sGCsb.GetDbConnectDefine(strKey & "X"))
        Assert.Equal({"http://h1", "http://h2"}, sGCsb.GetAdsHorDefine().Cast(Of String).ToArray())
        Assert.Equal({"http://v1"}, sGCsb.GetAdsVerDefine().Cast(Of String).ToArray())
    End Sub
End Class
