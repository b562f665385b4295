Imports System.Windows.Forms
Imports bizSpxx.pub
Imports PCLASS_B001.pub
Imports libSpxx

'maintain products, find products, download from the online catalogue, templates and import
<Collection("biz")>
Public Class JobsProductTests
    '类别等名称加上随机的后缀
    Private Shared Function NewName(ByVal strPrefix As String) As String
        ' Uses the first six hex digits of a new GUID in "N" format, which has 32 digits and no
        ' hyphens. "lb" therefore becomes an eight-character name that is unlikely to be reused by
        ' another run.
        Return strPrefix & Guid.NewGuid().ToString("N").Substring(0, 6)
    End Function

    ''' <summary>
    ''' Loads the local products under one category name into a fresh dsSpxx. Each test then reads
    ''' back only the rows in its own random category, not rows left by other tests.
    ''' </summary>
    Private Shared Function LocalRows(ByVal sBiz As clsTBizSpxx, ByVal strSplb As String) As dsSpxx
        Dim ds As New dsSpxx
        sBiz.bizSpxxGetSpxxFilterByTreeNode(strSplb, ds)
        Return ds
    End Function

    ''' <summary>
    ''' Runs once for each database kind, so every assertion below must hold on both back ends.
    ''' </summary>
    <Theory>
    <InlineData(EnumDbType.DbTypeAccess)>
    <InlineData(EnumDbType.DbTypeSqlServer)>
    Public Sub AddsEditsDeletesAndRepricesProducts(ByVal dbType As EnumDbType)
        Dim sBiz As clsTBizSpxx = Biz(dbType)
        SignedIn(sBiz)
        Dim strLb As String = NewName("lb")
        Dim strTm1 As String = NewCode(), strTm2 As String = NewCode()
        Dim rowIns As dsSpxx.商品信息Row = Nothing
        ' Nothing as the first argument makes this an insert. rowIns is Nothing here but is read
        ' after the edit below, so the call fills it with the row it wrote.
        Assert.Equal(1, sBiz.bizSpxxAddSpxxToLocal(Nothing, rowIns, strTm1, "可口可乐", strLb, "KKKL", "500ml", "瓶", "3.5", "", "", False, "").iReturn)
        Assert.Equal(1, sBiz.bizSpxxAddSpxxToLocal(Nothing, rowIns, strTm2, "雪碧", strLb, "XB", "", "瓶", "3", "", "", False, "").iReturn)
        ' Reloads both products from the database, so the edit starts from stored rows rather than
        ' from the rows the inserts built.
        Dim ds As dsSpxx = LocalRows(sBiz, strLb)

        '修改: 操作ID不变
        Dim row As dsSpxx.商品信息Row = ds.商品信息.First(Function(r) r.商品条码 = strTm1)
        ' The operation ID is kept so that the edit, the delete and the later detail and price
        ' queries can all check that the product keeps its identity.
        Dim strCzid As String = row.操作ID
        ' Passing the stored row as the first argument turns the call into an edit of that
        ' product. The next line expects rowIns to carry the same 操作ID as before the edit.
        Assert.Equal(1, sBiz.bizSpxxAddSpxxToLocal(row, rowIns, strTm1, "百事可乐", strLb, "BSKL", "500ml", "瓶", "4", "", "", False, "10").iReturn)
        Assert.Equal(strCzid, rowIns.操作ID)
        '售价不是数字: 出错, 已存的商品还在
        Assert.ThrowsAny(Of Exception)(Sub() sBiz.bizSpxxAddSpxxToLocal(row, rowIns, strTm1, "百事可乐", strLb, "BSKL", "500ml", "瓶", "四元", "", "", False, "10"))
        Assert.True(sBiz.sSpxxMod.sSpxx.IsExistLocalSpxxFindByBarcode(strTm1))

        '删除绑定的DataGridView中选中的行
        Dim grid As DataGridView = GridOf(ds.商品信息, False, ds.商品信息.Rows.IndexOf(ds.商品信息.First(Function(r) r.商品条码 = strTm2)))
        ' The count of 1 in the dataset and the single row after reloading show that the delete
        ' removes the row in memory and in the database. The surviving row is the edited one, with
        ' the same ID and its new name.
        Assert.Equal(1, sBiz.bizSpxxDeleteSpxxRows(grid, ds))
        Assert.Equal(1, ds.商品信息.Count)
        ds = LocalRows(sBiz, strLb)
        Assert.Equal(strCzid, ds.商品信息.Single().操作ID)
        Assert.Equal("百事可乐", ds.商品信息(0).商品名称)

        '详细信息: 售价、库存、最近进价
        Assert.Equal(1, sBiz.bizCgjhSaveCgxxBySpCzidAndPrice(New dsSpcg, "", EnumKcbdType.入库, strCzid, "5", "2.2"))
        Dim rlt As clsTResult.rltSpxxSpxx = sBiz.bizSpxxGetSpxxBySpCzid(strCzid)
        Assert.Equal(1, rlt.iReturn)
        Assert.Equal({"BSKL", "百事可乐", strTm1}, {rlt.strSpjm, rlt.strSpmc, rlt.strSptm})
        ' The text values are parsed as Decimal before comparing, so "4" and "4.00" both pass.
        Assert.Equal({4D, 5D, 2.2D}, {Decimal.Parse(rlt.strYssj), Decimal.Parse(rlt.strKcsl), Decimal.Parse(rlt.strScjj)})

        '调价
        Assert.Equal(1, sBiz.bizSpxxSetSptjSaveTjxx(strCzid, "4.5"))
        Assert.Equal(4.5D, Decimal.Parse(sBiz.bizSpxxGetSpxxBySpCzid(strCzid).strYssj))
    End Sub

    ''' <summary>
    ''' Covers keyword search and the per-category totals shown in a TreeView, a CheckedListBox and
    ''' a ComboBox.
    ''' </summary>
    <Theory>
    <InlineData(EnumDbType.DbTypeAccess)>
    <InlineData(EnumDbType.DbTypeSqlServer)>
    Public Sub FindsProductsAndCountsCategories(ByVal dbType As EnumDbType)
        Dim sBiz As clsTBizSpxx = Biz(dbType)
        SignedIn(sBiz)
        Dim strLb As String = NewName("lb")
        ' The random short code is one of the search keys below, so that search can only match
        ' this test's product.
        Dim strJm As String = NewName("Q")
        Dim strTm As String = NewCode()
        Dim rowIns As dsSpxx.商品信息Row = Nothing
        ' The return values of these two inserts are not checked; the assertions further down
        ' depend on both rows existing.
        sBiz.bizSpxxAddSpxxToLocal(Nothing, rowIns, strTm, "农夫山泉矿泉水", strLb, strJm, "", "瓶", "2", "", "", False, "")
        '短条码(10位以内)的商品不计入CheckedListBox的类别合计
        sBiz.bizSpxxAddSpxxToLocal(Nothing, rowIns, strTm.Substring(3), "店内面包", strLb, "", "", "个", "5", "", "", False, "")

        ' The short code, a fragment inside the name and the full barcode must each find the
        ' product. Single with a barcode predicate lets other matching rows, such as the
        ' short-barcode product, appear without failing the test.
        For Each strKey As String In {strJm, "山泉矿泉", strTm}
            Dim ds As New dsSpxx
            Assert.Equal(1, sBiz.bizSpxxGetSpxxFilterByKeyword(strKey, ds).iReturn)
            Assert.Equal("农夫山泉矿泉水", ds.商品信息.Single(Function(r) r.商品条码 = strTm).商品名称)
        Next

        Dim tv As New TreeView
        Assert.True(sBiz.bizSpxxGetLocalSplbSumToTreeView(tv) > 1)
        ' Category nodes are the children of the first root node, and each node's text is the name
        ' followed by the count in brackets.
        Assert.Contains(strLb & "(2)", tv.Nodes(0).Nodes.Cast(Of TreeNode)().Select(Function(n) n.Text))
        Dim clb As New CheckedListBox
        Assert.True(sBiz.bizSpxxGetLocalSplbSumToCheckListBox(clb) > 0)
        Assert.Contains(strLb & "(1)", clb.Items.Cast(Of String)())

        ' NewName("") gives a bare six-character key. After this insert the combo box filled from
        ' the "商品类别" parameters must contain the category name.
        Assert.Equal(1, sBiz.sSpxxMod.sCsb.InsertCsbSpLb(NewName(""), strLb))
        Dim cbx As New ComboBox
        Assert.True(sBiz.bizSpxxGetComboBoxByCsb(cbx, "商品类别") > 1)
        Assert.Contains(strLb, cbx.Items.Cast(Of String)())
    End Sub

    '网上商品库中的新商品, 返回条码
    Private Shared Function NewRemoteSpxx(ByVal strSplb As String, ByVal strSpmc As String) As String
        ' Inserts straight into the server table, with @p0…@p4 bound in argument order and the
        ' price fixed at 2.5 in the SQL. The manufacturer value holds an apostrophe and a
        ' backslash, and the download test checks that it arrives unchanged. Returns the barcode.
        Dim strTm As String = NewCode()
        VVServer().ExecuteSql("insert into SPXX (操作ID, 所属类别, 商品条码, 商品名称, 预设售价, 生产厂商) values (@p0, @p1, @p2, @p3, 2.5, @p4)",
                              New clsTComm().GetCZID("311"), strSplb, strTm, strSpmc, "O'Brien\Co")
        Return strTm
    End Function

    '在类别树中选中该类别下载(进度条、状态栏), 返回CheckedListBox中的类别合计
    Private Shared Function DownloadByTree(ByVal sBiz As clsTBizSpxx, ByVal strSplb As String, ByVal iCount As Integer) As String()
        ' The tree gets one root with one checked child whose text is "category(count)". The
        ' download reads its selection from this tree, and all the controls are disposed when the
        ' Using ends.
        Using f As New Form, ss As New StatusStrip, tv As New TreeView With {.CheckBoxes = True}, clb As New CheckedListBox
            Dim lbl As New ToolStripStatusLabel, tspb As New ToolStripProgressBar
            tv.Nodes.Add("所有类别").Nodes.Add(strSplb & "(" & iCount & ")").Checked = True
            ss.Items.AddRange({lbl, tspb})
            f.Controls.AddRange({ss, tv, clb})
            '如用户: 对话框出现时按它的默认按钮(是/确定)
            Dim tmr As New Timer With {.Interval = 100, .Enabled = True}
            AddHandler tmr.Tick, Sub() Application.OpenForms.Cast(Of Form)().Where(Function(d) d.Modal).ToList().ForEach(Sub(d) d.AcceptButton.PerformClick())
            Assert.Equal(1, sBiz.bizSpxxGetRemoteSpxxToLocalByTreeView(lbl, tv, tspb, clb))
            ' Disposed before the checks, so it stops clicking buttons on any later dialog.
            tmr.Dispose()
            ' The progress bar's maximum is expected to equal the count given in the tree node,
            ' e.g. 3 or 10.
            Assert.Equal(iCount, tspb.Maximum)
            Return clb.Items.Cast(Of String)().ToArray()
        End Using
    End Function

    <Theory>
    <InlineData(EnumDbType.DbTypeAccess)>
    <InlineData(EnumDbType.DbTypeSqlServer)>
    Public Sub DownloadsFromTheOnlineCatalogue(ByVal dbType As EnumDbType)
        Dim sBiz As clsTBizSpxx = Biz(dbType)
        ' The returned VV ID is the key for reading this user's charges in VVSPENDS below.
        Dim strVV As String = SignedIn(sBiz, 100)
        Dim strLb As String = NewName("lb")
        ' This product sits in a different random category, so the tree download of strLb does not
        ' include it; it is fetched only by its barcode.
        Dim strTm As String = NewRemoteSpxx(NewName("lb"), "网上商品0")
        For i As Integer = 1 To 3
            NewRemoteSpxx(strLb, "网上商品" & i)
        Next
        ' Gives "records,golds,products" for the user, e.g. "1,1,1" after one product has been
        ' downloaded by barcode.
        Dim strSpends As String = "select concat(count(*), ',', sum(GOLDS), ',', sum(SPCOUNT)) from VVSPENDS where VV_ID=@p0"

        '按条码下载一个
        Assert.Equal(1, sBiz.bizSpxxGetRemoteSpxxToLocal(strTm).iReturn)
        Dim ds As New dsSpxx
        Assert.Equal(1, sBiz.bizSpxxGetSpxxFilterByKeyword(strTm, ds).iReturn)
        Assert.Equal("网上商品0", ds.商品信息.Single().商品名称)
        Assert.Equal("1,1,1", VVServer().ExecuteScalar(strSpends, strVV))

        '按选中的类别下载; 再下载一次时不重复, 也不再扣VV币
        Assert.Contains(strLb & "(3)", DownloadByTree(sBiz, strLb, 3))
        ' The second download of the same category must add no rows and no charge. The totals
        ' "2,4,4" are the barcode record plus one record of 3 golds for 3 products.
        DownloadByTree(sBiz, strLb, 3)
        ds = LocalRows(sBiz, strLb)
        Assert.Equal({"网上商品1", "网上商品2", "网上商品3"}, ds.商品信息.Select(Function(r) r.商品名称).OrderBy(Function(s) s).ToArray())
        Assert.All(ds.商品信息, Sub(r) Assert.Equal("O'Brien\Co", r.生产厂商))
        Assert.Equal("2,4,4", VVServer().ExecuteScalar(strSpends, strVV))
    End Sub

    'VV币不够时只下载约30%: 10个商品的限额为3, 第4个之后停止
    <Fact>
    Public Sub ShortOfGoldsDownloadsOnlyAPart()
        Dim sBiz As clsTBizSpxx = BizAccess
        SignedIn(sBiz, 5)
        Dim strLb As String = NewName("lb")
        For i As Integer = 1 To 10
            NewRemoteSpxx(strLb, "网上商品" & i)
        Next
        DownloadByTree(sBiz, strLb, 10)
        Assert.Equal(4, LocalRows(sBiz, strLb).商品信息.Count)
    End Sub

    '选择各列(按列名预选), 导入数据库
    Private Shared Function ImportIntoDb(ByVal sBiz As clsTBizSpxx, ByVal ds As DataSet, Optional ByRef strFields() As String = Nothing) As Integer
        ' Eight combo boxes, one per template column, passed to both import methods in the same
        ' argument order.
        Dim cbxs() As ComboBox = Enumerable.Range(0, 8).Select(Function(i) New ComboBox).ToArray()
        Assert.Equal(1, sBiz.bizSpxxImportSpxxShowFields(ds, cbxs(0), cbxs(1), cbxs(2), cbxs(3), cbxs(4), cbxs(5), cbxs(6), cbxs(7)))
        ' Returns the column chosen for each box through the ByRef array, so the caller can check
        ' the preselection.
        strFields = cbxs.Select(Function(c) c.Text).ToArray()
        Using ss As New StatusStrip, tspb As New ToolStripProgressBar, txt As New RichTextBox
            ss.Items.Add(tspb)
            ' Returns the result of bizSpxxImportSpxxIntoDb unchanged. The tests expect 1 when
            ' rows are saved and 0 when every barcode already exists.
            Return sBiz.bizSpxxImportSpxxIntoDb(ds, tspb, txt, cbxs(0), cbxs(1), cbxs(2), cbxs(3), cbxs(4), cbxs(5), cbxs(6), cbxs(7))
        End Using
    End Function

    <Fact>
    Public Sub ExportsTemplatesAndImportsCsvAndXls()
        Dim sBiz As clsTBizSpxx = BizAccess
        SignedIn(sBiz)
        Dim strLb As String = NewName("lb")
        Dim strTms() As String = {NewCode(), NewCode(), NewCode(), NewCode(), NewCode(), NewCode()}

        'CSV模板, 填上两个商品后导入
        Assert.Equal(1, sBiz.bizSpxxExportSpxxMbForCsv())
        Dim strCsv As String = Path.Combine(Environment.CurrentDirectory, "商品信息模板.csv")
        Assert.Equal({"商品条码,商品名称,所属类别,商品规格,商品单位,商品颜色,参考进价,参考售价"}, File.ReadAllLines(strCsv))
        ' Appends two products. The empty fields keep eight comma-separated values in each row,
        ' matching the header.
        File.AppendAllLines(strCsv, {strTms(0) & ",矿泉水," & strLb & ",550ml,瓶,,1.2,2", strTms(1) & ",面包," & strLb & ",,个,,2,3.5"})
        Dim ds As New DataSet
        Assert.Equal(1, sBiz.bizSpxxImportSpxxFromCsv(strCsv, ds))
        Dim strFields() As String = Nothing
        Assert.Equal(1, ImportIntoDb(sBiz, ds, strFields))
        ' The boxes are not filled in file column order: box 0 gets 商品条码, box 1 gets 商品单位, and so
        ' on, following the argument order of the import methods.
        Assert.Equal({"商品条码", "商品单位", "商品规格", "参考进价", "所属类别", "商品名称", "参考售价", "商品颜色"}, strFields)

        '再导入时已有的条码不再保存
        File.AppendAllLines(strCsv, {strTms(2) & ",饼干," & strLb & ",,包,,3,5"})
        ' The file now holds the two saved products plus 饼干. The first import saves only the new
        ' barcode and returns 1; repeating it finds every barcode stored and returns 0.
        Assert.Equal(1, sBiz.bizSpxxImportSpxxFromCsv(strCsv, ds))
        Assert.Equal(1, ImportIntoDb(sBiz, ds))
        Assert.Equal(0, ImportIntoDb(sBiz, ds))

        'XLS模板(Excel), 填上一个商品后导入
        Assert.Equal(1, sBiz.bizSpxxExportSpxxMbForXls())
        Dim strXls As String = Path.Combine(Environment.CurrentDirectory, "商品信息模板.xls")
        Dim xla As New Microsoft.Office.Interop.Excel.ApplicationClass
        ' Opens the template saved above through Excel interop. Cells are 1-based: row 1 is the
        ' header, and row 2 takes objRow(j - 1) in column j.
        Dim xlw As Microsoft.Office.Interop.Excel.Worksheet = xla.Workbooks.Open(strXls).Worksheets.Item(1)
        Dim objRow() As Object = {strTms(3), "牛奶", strLb, "250ml", "盒", Nothing, "3", "4.5"}
        For j As Integer = 1 To 8
            xlw.Cells(2, j).value = objRow(j - 1)
        Next
        Assert.Equal("参考售价", xlw.Cells(1, 8).value)
        xlw.SaveAs(strXls)
        Assert.Equal(1, sBiz.bizSpxxImportSpxxFromXls(strXls, ds))
        Assert.Equal(1, ImportIntoDb(sBiz, ds))

        '没有进价列, 没有售价列: 价格不设
        File.WriteAllLines(strCsv, {"商品条码,商品名称,所属类别,参考售价", strTms(4) & ",盐," & strLb & ",2"})
        Assert.Equal(1, sBiz.bizSpxxImportSpxxFromCsv(strCsv, ds))
        Assert.Equal(1, ImportIntoDb(sBiz, ds))
        File.WriteAllLines(strCsv, {"商品条码,商品名称,所属类别,参考进价", strTms(5) & ",糖," & strLb & ",1"})
        Assert.Equal(1, sBiz.bizSpxxImportSpxxFromCsv(strCsv, ds))
        Assert.Equal(1, ImportIntoDb(sBiz, ds))

        Dim dsSp As dsSpxx = LocalRows(sBiz, strLb)
        ' All six barcodes end up under the category: two from the first CSV, one from the second
        ' import, one from the sheet and one from each reduced CSV.
        Assert.Equal(strTms, dsSp.商品信息.Select(Function(r) r.商品条码).OrderBy(Function(s) s).ToArray())
        Dim row As dsSpxx.商品信息Row = dsSp.商品信息.Single(Function(r) r.商品条码 = strTms(3))
        ' The sheet's spec column is stored as 规格型号, and both prices are compared as text after
        ' CStr.
        Assert.Equal({"牛奶", "250ml", "盒", "3", "4.5"}, {row.商品名称, row.规格型号, row.商品单位, CStr(row.预设进价), CStr(row.预设售价)})
    End Sub
End Class
