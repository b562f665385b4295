Imports System.Windows.Forms
Imports bizSpxx.pub
Imports PCLASS_B001.pub
Imports libSpxx

'purchasing, POS sale, checkout and refund, parked sales, customer display
<Collection("biz")>
Public Class JobsPosTests

    '如商品维护窗口新增一个商品, 返回操作ID
    Private Shared Function NewProduct(ByVal sBiz As clsTBizSpxx, ByVal strSplb As String, ByVal strPrice As String, ByRef strSptm As String) As String
        ' strSptm hands the new barcode back to the caller; passing a literal for it, as the sale
        ' test does, simply discards the barcode.
        strSptm = NewCode()
        Dim rowNew As dsSpxx.商品信息Row = Nothing
        ' The call fills rowNew with the stored row; its 操作ID is the product id the other jobs
        ' take.
        Assert.Equal(1, sBiz.bizSpxxAddSpxxToLocal(Nothing, rowNew, strSptm, "商品" & strSptm, strSplb, "jm", "", "个", strPrice, "", "", False, "").iReturn)
        Return rowNew.操作ID
    End Function

    Private Shared Function Stock(ByVal sBiz As clsTBizSpxx, ByVal strCzid As String) As Decimal
        Return sBiz.sSpxxMod.sSpxx.GetCurKcslBySpczid(strCzid)
    End Function

    <Theory>
    <InlineData(EnumDbType.DbTypeAccess)>
    <InlineData(EnumDbType.DbTypeSqlServer)>
    Public Sub PurchaseLinesBookAndReverseStock(ByVal dbType As EnumDbType)
        Dim sBiz As clsTBizSpxx = Biz(dbType)
        SignedIn(sBiz)
        ' A unique category makes the tree node below match this product alone.
        Dim strSplb As String = "类" & NewCode()
        Dim strSptm As String = ""
        Dim strCzid As String = NewProduct(sBiz, strSplb, "8", strSptm)

        '查找: 按操作ID, 按名称(加密保存)到表格, 按类别节点
        Dim dsSpxx As New dsSpxx
        Assert.Equal(strSptm, sBiz.bizCgjhGetSpxxBySpCzid(strCzid, dsSpxx).strSptm)
        Dim grid As New DataGridView
        Dim tree As New TreeView
        Dim f As New Form
        f.Controls.AddRange({grid, tree})
        ' CreateControl gives the grid and tree their handles, so binding and node lookups work
        ' without showing the form.
        f.CreateControl()
        Assert.True(sBiz.bizCgjhGetSpxxListByKeySearch(dsSpxx, grid, tree, "商品" & strSptm))
        Assert.Equal(strCzid, CType(grid.DataSource, dsSpxx).商品信息(0).操作ID)
        ' The node text is the category followed by its product count in parentheses.
        tree.SelectedNode = tree.Nodes.Add(strSplb & "(1)")
        Assert.Equal(1, sBiz.bizCgjhGetSpxxByTreeNode(tree, dsSpxx, grid))

        '入库5, 再确定为退货2: 本商品待入库的一行被替换
        Dim dsSpcg As New dsSpcg
        Assert.Equal(1, sBiz.bizCgjhSaveCgxxBySpCzidAndPrice(dsSpcg, "", EnumKcbdType.入库, strCzid, "5", "6.5"))
        Assert.Equal(5D, Stock(sBiz, strCzid))
        Assert.Equal(1, sBiz.bizCgjhSaveCgxxBySpCzidAndPrice(dsSpcg, "", EnumKcbdType.采购退货, strCzid, "2", "6.5"))
        ' −2, not 3: the return replaced the pending entry of 5 instead of adding to it.
        Assert.Equal(-2D, Stock(sBiz, strCzid))
        Assert.Equal(6.5D, CDec(sBiz.bizCgjhGetSpxxBySpCzid(strCzid, dsSpxx).strScjj))
        '其它类型不保存, 待入库的一行和库存不变
        Assert.Equal(0, sBiz.bizCgjhSaveCgxxBySpCzidAndPrice(dsSpcg, "", EnumKcbdType.盘点调整, strCzid, "3", "6.5"))
        Assert.Equal(-2D, Stock(sBiz, strCzid))

        '按字段值的一行和它的进货单
        Dim strJhd As String = New clsTComm().GetCZID("JHD")
        ' Quantity 4 at unit price 6.
        Assert.Equal(1, sBiz.bizCgjhSaveCgxxByFieldValue(dsSpcg, EnumKcbdType.入库, "6", "6.5", strCzid, "4", strJhd))
        Dim dsVwSpcg As New dsVwSpcg
        Dim rltCg As clsTResult.rltSpcgSpcg = sBiz.bizCgjhAddRowData(strJhd, "1", Now.ToString(), "NO1", dsSpxx, dsSpcg, dsVwSpcg, EnumKcbdType.入库)
        Assert.Equal(1, rltCg.iReturn)
        ' 4 × 6 = 24, both the row sum and the purchase order's payable amount.
        Assert.Equal(24D, CDec(rltCg.strSumPrice))
        ' 4, not 2: this line also replaced the pending return.
        Assert.Equal(4D, Stock(sBiz, strCzid))
        Assert.Equal(24D, CDec(LocalDb(dbType).ExecuteScalar("select 应付金额 from 进货单 where 操作ID=@p0", strJhd)))

        '删除该行冲回库存
        Assert.Equal(1, sBiz.bizCgjhDeleteSpcgRow(dsVwSpcg.VW_SPXX_SPCG(0), dsVwSpcg))
        Assert.Equal(0, dsVwSpcg.VW_SPXX_SPCG.Count)
        ' Deleting the line takes stock back to 0 and leaves no 商品采购 row for the product.
        Assert.Equal(0D, Stock(sBiz, strCzid))
        Assert.Equal(0, CInt(LocalDb(dbType).ExecuteScalar("select count(*) from 商品采购 where 商品操作ID=@p0", strCzid)))
    End Sub

    <Theory>
    <InlineData(EnumDbType.DbTypeAccess)>
    <InlineData(EnumDbType.DbTypeSqlServer)>
    Public Sub SaleCheckoutAndRefund(ByVal dbType As EnumDbType)
        Dim sBiz As clsTBizSpxx = Biz(dbType)
        Dim strVVId As String = SignedIn(sBiz, 5)
        Dim strSptmA As String = "", strSptmB As String = ""
        Dim strA As String = NewProduct(sBiz, "饮料", "12.50", strSptmA)
        Dim strB As String = NewProduct(sBiz, "饮料", "", strSptmB)
        ' A product in the weighing category is added; its barcode is not needed.
        NewProduct(sBiz, "零称类", "", "")
        Dim strSptmC As String = NewCode()
        ' C exists only in the VV server's product table, at price 3, so it can only be obtained
        ' by download.
        VVServer().ExecuteSql("insert into SPXX (操作ID, 所属类别, 商品条码, 商品名称, 预设售价) values (@p0, '饮料', @p1, '雪碧', 3)", New clsTComm().GetCZID("311"), strSptmC)
        '小票写到设置的文件, 没有设置(MariaDB上)时写到文件LPT1
        Dim strPrn As String = If(dbType = EnumDbType.DbTypeAccess, Path.Combine(Path.GetTempPath(), "prn" & NewCode()), "")
        If File.Exists("LPT1") Then File.Delete("LPT1")
        sBiz.bizCfgSetConfigValueByComboBox(New ComboBox With {.Name = "cbxPrint", .Text = strPrn}, clsTCsb.EffectRange.Common)
        Dim rowHy As dsHyxx.HYXXRow = New dsHyxx().HYXX.NewHYXXRow
        rowHy.CZID = New clsTComm().GetCZID("HY")
        rowHy.ID = "C" & NewCode()
        rowHy.SCORE = 0
        ' The member starts at score 0, so the checkout must raise it by exactly the sale amount.
        sBiz.sSpxxMod.sSpxx.InsertHyxx(rowHy)

        Dim dsSpxx As New dsSpxx
        Dim ds As New dsSpxs
        Dim strXsd As String = New clsTComm().GetCZID("XSD")
        Assert.Equal(1, sBiz.bizSpPosAddNewXsxx(ds, strXsd))
        Dim rlt As clsTResult.rltSpxxPos = sBiz.bizSpPosGetSpxx(dsSpxx, ds, strSptmA, "2", strXsd, 0, 0D, "")
        ' 2 × 12.50 = 25.
        Assert.Equal(25D, rlt.dSpSum)
        '没有售价: 询问(测试中为10)并保存
        rlt = sBiz.bizSpPosGetSpxx(dsSpxx, ds, strSptmB, "1", strXsd, 2, rlt.dSpSum, "")
        ' 25 + 10 for B.
        Assert.Equal(35D, rlt.dSpSum)
        Assert.Equal(10D, CDec(sBiz.sSpxxMod.sSpxx.GetLocalSpxxPrice(strB)))
        '本地没有的条码: 设置不下载时询问新商品的价格; 设置下载时从网上商品库下载, 记一次消费
        Dim ckbDownSpxx As New CheckBox With {.Name = "ckbDownSpxx", .Checked = False}
        sBiz.bizCfgSetConfigValueByCheckBox(ckbDownSpxx, clsTCsb.EffectRange.Local)
        Dim rltOff As clsTResult.rltSpxxPos = sBiz.bizSpPosGetSpxx(dsSpxx, ds, strSptmC, "1", strXsd, 3, rlt.dSpSum, "")
        ' Without downloading, only the price prompt is flagged, and the sale still holds just A
        ' and B.
        Assert.True(rltOff.bShowSpxxPrice AndAlso Not rltOff.bDownloaded AndAlso ds.POS销售商品.Count = 2)
        ckbDownSpxx.Checked = True
        sBiz.bizCfgSetConfigValueByCheckBox(ckbDownSpxx, clsTCsb.EffectRange.Local)
        rlt = sBiz.bizSpPosGetSpxx(dsSpxx, ds, strSptmC, "1", strXsd, 3, rlt.dSpSum, "")
        Assert.True(rlt.bDownloaded)
        ' 35 + 3 = 38, and the download is recorded as one spend for this barcode on the VV
        ' server.
        Assert.Equal(38D, rlt.dSpSum)
        Assert.Equal(1, CInt(VVServer().ExecuteScalar("select count(*) from VVSPENDS where VV_ID=@p0 and SPMEMO=@p1", strVVId, strSptmC)))
        '下载了但数量不对: 没有加入销售
        Dim strSptmD As String = NewCode()
        VVServer().ExecuteSql("insert into SPXX (操作ID, 所属类别, 商品条码, 商品名称, 预设售价) values (@p0, '饮料', @p1, '可乐', 3)", New clsTComm().GetCZID("311"), strSptmD)
        ' The quantity "两" is not a number, so the call returns −1 and the lines stay at A, B and
        ' C.
        Assert.Equal(-1, sBiz.bizSpPosGetSpxx(dsSpxx, ds, strSptmD, "两", strXsd, 4, rlt.dSpSum, "").iReturn)
        Assert.Equal(3, ds.POS销售商品.Count)
        '任意价商品
        rlt = sBiz.bizSpPosGetSpxxAnyPrice(dsSpxx, ds, "1", strXsd, 4, rlt.dSpSum, "")
        ' 38 + 10 for the any-price item.
        Assert.Equal(48D, rlt.dSpSum)

        '结算
        Dim iSales As Integer = 0
        ' 48 is paid in cash and a receipt is printed. The call fills iSales, which the refund
        ' below passes on.
        Assert.Equal(1, sBiz.bizSpPosSaveSpxs(ds, "48", "现金", Now, "打印小票", rowHy.ID, iSales).iReturn)
        Dim strReceipt As String = File.ReadAllText(If(strPrn = "", "LPT1", strPrn), Text.Encoding.GetEncoding(936))
        ' The receipt shows the sale id without its XSD prefix.
        Assert.Contains("销售单号:" & strXsd.Replace("XSD", ""), strReceipt)
        Assert.Contains("实收总额:48.00", strReceipt)
        Dim db As clsTDb = LocalDb(dbType)
        Assert.Equal(48D, CDec(db.ExecuteScalar("select 应付金额 from POS销售单 where 操作ID=@p0", strXsd)))
        Assert.Equal(48D, CDec(db.ExecuteScalar("select sum(销售总金额) from POS销售商品 where 销售操作ID=@p0", strXsd)))
        ' Two of A were sold with no stock entered: −2.
        Assert.Equal(-2D, Stock(sBiz, strA))
        ' The member's score rises by the full 48.
        Assert.Equal(48D, CDec(db.ExecuteScalar("select SCORE from HYXX where ID=@p0", rowHy.ID)))
        ' The grade change for the VV user is recorded as SQL text in DBSQL.
        Assert.Equal(1, CInt(db.ExecuteScalar("select count(*) from DBSQL where SQLTEXT=@p0", "execute SP_ADD_GRADE_N " & strVVId & ",1")))

        '退货存为负数, 商品回库
        Dim dsTh As New dsSpxs
        Dim strTh As String = New clsTComm().GetCZID("XSD")
        sBiz.bizSpPosGetSpxx(dsSpxx, dsTh, strSptmA, "1", strTh, 0, 0D, "")
        ' Refunding one A at 12.50 is saved as a sale with a negative amount.
        Assert.Equal(1, sBiz.bizSpPosThAddNewXsxx(dsTh, strTh, "退货", "12.50", "12.50", iSales))
        Assert.Equal(-12.5D, CDec(db.ExecuteScalar("select 应付金额 from POS销售单 where 操作ID=@p0", strTh)))
        ' −2 plus the one returned gives −1.
        Assert.Equal(-1D, Stock(sBiz, strA))
    End Sub

    <Fact>
    Public Sub ParkTwoSalesAndRecallOne()
        Dim sBiz As clsTBizSpxx = BizAccess
        SignedIn(sBiz)
        ' Parked sales are kept in dsGdd.xml in the current folder; deleting it keeps sales parked
        ' by earlier runs out of the count.
        If File.Exists("dsGdd.xml") Then File.Delete("dsGdd.xml")
        Dim strXsd(1) As String
        For i As Integer = 0 To 1
            Dim strSptm As String = ""
            ' Prices are 2 and 3 with three of each, so the parked totals are 6 and 9.
            NewProduct(sBiz, "饮料", CStr(i + 2), strSptm)
            Dim ds As New dsSpxs
            strXsd(i) = New clsTComm().GetCZID("XSD")
            sBiz.bizSpPosAddNewXsxx(ds, strXsd(i))
            sBiz.bizSpPosGetSpxx(New dsSpxx, ds, strSptm, "3", strXsd(i), 0, 0D, "")
            Assert.Equal(1, sBiz.bizSpPosSetGdsp(ds, strXsd(i), CStr(3 * (i + 2)), "挂单" & i))
        Next
        Dim dsNew As New dsSpxs
        Dim iCount As Integer = 0
        Dim dSum As Decimal = 0
        ' The call fills iCount and dSum with 3 pieces and 6.
        Assert.Equal(1, sBiz.bizSpPosGetGdsp(dsNew, strXsd(0), iCount, dSum))
        Assert.Equal(3, iCount)
        Assert.Equal(6D, dSum)
        '取过的不能再取, 另一张仍挂着
        Dim dsAgain As New dsSpxs
        ' The zero arguments only take the call's outputs, which are not needed; the empty result
        ' shows the first sale left parking when it was recalled.
        sBiz.bizSpPosGetGdsp(dsAgain, strXsd(0), 0, 0D)
        Assert.Equal(0, dsAgain.POS销售商品.Count)
        dSum = 0
        Assert.Equal(1, sBiz.bizSpPosGetGdsp(dsAgain, strXsd(1), 0, dSum))
        Assert.Equal(9D, dSum)
    End Sub

    <Fact>
    Public Sub CustomerDisplayShowsOnlineZeroThenAmount()
        Dim sBiz As clsTBizSpxx = BizAccess
        SignedIn(sBiz)
        Dim strSptm As String = ""
        NewProduct(sBiz, "饮料", "12.50", strSptm)
        ' Turns the display on COM1 on with common range. The finally block turns it off again, so
        ' later tests on the shared instance send nothing to the port.
        sBiz.bizCfgSetConfigValueByCheckBox(New CheckBox With {.Name = "cbkShowLED", .Checked = True}, clsTCsb.EffectRange.Common)
        sBiz.bizCfgSetConfigValueByRadioButton(New RadioButton With {.Name = "rdbCOM1", .Checked = True}, clsTCsb.EffectRange.Common)
        Using pty As New PtyPair
            Try
                Assert.Equal(1, sBiz.bizSpPosInitLedShow())
                Dim ds As New dsSpxs
                sBiz.bizSpPosAddNewXsxx(ds, "XSDLED")
                Assert.Equal(1, sBiz.bizSpPosGetSpxx(New dsSpxx, ds, strSptm, "1", "XSDLED", 0, 0D, "12.50").iReturn)
                '初始化, 在线灯, 0.00, 加入商品后的金额
                Dim strExpect As String = Chr(27) & "@" & Chr(27) & "s2" & Chr(27) & "QA0.00" & vbCr & Chr(27) & "QA12.50" & vbCr
                ' Waits until at least as many characters as expected have arrived, then compares
                ' exactly, so extra output also fails.
                Assert.Equal(strExpect, pty.Received(Function(s) s.Length >= strExpect.Length))
            Finally
                ' bEnable is cleared on sLedShow as well as in the saved setting, so output stops
                ' at once.
                sBiz.sSpxxMod.sLedShow.bEnable = False
                sBiz.bizCfgSetConfigValueByCheckBox(New CheckBox With {.Name = "cbkShowLED", .Checked = False}, clsTCsb.EffectRange.Common)
            End Try
        End Using
    End Sub
End Class
