' Handles purchase records and POS sales on the same shared objects: sSpxxMod.sSpxx for local
' data, sCsb for settings, sLedShow for the customer display and sUserMod for the current user. A
' purchase builds one 商品采购 row from the product lookup, with a negative quantity for 采购退货. It
' either puts the row into the caller's dataset or saves it locally in place of earlier records. A
' POS scan looks the barcode up locally, may download it from the remote catalogue, asks for a
' missing price and appends a sale line while raising the running count and total.
' bizSpPosInitLedShow must run first, because it sets the bEnable flag that bizSpPosSetLedShow
' checks. IsTesting turns off every dialog and supplies fixed input instead.
Imports PCLASS_B001.pub
Imports PCLASS_C001.pub
Imports libUser

Partial Public Class clsTBizSpxx
#Region "信息"

#End Region

#Region "业务方法"
#Region "采购进货"
    ''' <summary>
    ''' Builds one purchase row in memory only, with nothing saved. The table is cleared before any
    ''' parsing, so a bad price or quantity string leaves it empty and returns -1. With strSl "5",
    ''' 采购退货 stores -5, while 入库 and every other type store 5.
    ''' </summary>
    Public Function bizCgjhSaveCgxxByFieldValue(ByRef dsSpcgIn As libSpxx.dsSpcg, ByVal enumMe As PCLASS_B001.pub.EnumKcbdType, _
                                                 ByVal strCkjj As String, ByVal strScjj As String, ByVal strSpCzid As String, _
                                                 ByVal strSl As String, ByVal strJhdCzid As String) As Integer

        ''' <summary>
        ''' 来自类似EF中的 ByFieldValue
        ''' </summary>

        Try
            Dim rltSpxx As clsTResult.rltSpxxSpxx
            ' Only the barcode is taken from the lookup; both prices come from the caller's
            ' strings.
            rltSpxx = bizSpxxGetSpxxBySpCzid(strSpCzid)
            dsSpcgIn.商品采购.Clear()
            Dim rowSpcg As libSpxx.dsSpcg.商品采购Row = dsSpcgIn.商品采购.New商品采购Row
            rowSpcg.操作ID = sSpxxMod.sSpxx.GetCzID("311")
            ' 门市编号 and 操作员 both hold the current user's VV_ID text.
            rowSpcg.门市编号 = sUserMod.gVvUserInfo.VV_ID.ToString
            rowSpcg.参考进价 = Decimal.Parse(strCkjj)
            rowSpcg.上次进价 = Decimal.Parse(strScjj)
            rowSpcg.商品条码 = rltSpxx.strSptm
            rowSpcg.商品操作ID = strSpCzid
            If enumMe = EnumKcbdType.入库 Then
                rowSpcg.数量 = Integer.Parse(strSl)
            ElseIf enumMe = EnumKcbdType.采购退货 Then
                rowSpcg.数量 = -1 * Integer.Parse(strSl)
            Else
                rowSpcg.数量 = Integer.Parse(strSl)
            End If
            rowSpcg.操作员 = sUserMod.gVvUserInfo.VV_ID.ToString
            rowSpcg.操作时间 = Now
            rowSpcg.进货单操作ID = strJhdCzid
            rowSpcg.CO_ID = sUserMod.gVvCoId
            dsSpcgIn.商品采购.Add商品采购Row(rowSpcg)
            Return 1
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            Return -1
        End Try
    End Function


    ''' <summary>
    ''' Replaces the local purchase record of this product: the earlier records are deleted only
    ''' after the new one is saved. It returns 1 when saved, 0 when the insert fails or the type is
    ''' unsupported (the earlier records stay), and -1 on an exception, including a bad price or
    ''' quantity string.
    ''' </summary>
    Public Function bizCgjhSaveCgxxBySpCzidAndPrice(ByRef dsSpcgIn As libSpxx.dsSpcg, ByVal strCgJhd As String, ByVal spcgType As EnumKcbdType, _
                                   ByVal strSpCzid As String, ByVal strSpCount As String, ByVal strSpNewPrice As String) As Integer
        ''' <summary>
        ''' 保存采购信息BySpCzidAndPrice
        ''' </summary>

        Dim dsSpcgThis As New libSpxx.dsSpcg
        ' The row is built in the private dataset dsSpcgThis, so the caller's dataset changes only
        ' on success, through Merge.
        Dim rltSpxx As clsTResult.rltSpxxSpxx

        Try
            rltSpxx = bizSpxxGetSpxxBySpCzid(strSpCzid)
            Dim rowSpcg As libSpxx.dsSpcg.商品采购Row = dsSpcgThis.商品采购.New商品采购Row
            rowSpcg.操作ID = sSpxxMod.sSpxx.GetCzID("311")
            rowSpcg.门市编号 = sUserMod.gVvUserInfo.VV_ID.ToString()
            rowSpcg.参考进价 = Decimal.Parse(strSpNewPrice)
            ' Unlike the builder above, the last price comes from the product lookup's text, so a
            ' lookup without a numeric price ends in -1.
            rowSpcg.上次进价 = Decimal.Parse(rltSpxx.strScjj)
            rowSpcg.商品条码 = rltSpxx.strSptm
            rowSpcg.商品操作ID = strSpCzid
            rowSpcg.进货单操作ID = strCgJhd
            ' Same quantity sign rule as the builder above: only 采购退货 negates.
            If spcgType = EnumKcbdType.入库 Then
                rowSpcg.数量 = Integer.Parse(strSpCount)
            ElseIf spcgType = EnumKcbdType.采购退货 Then
                rowSpcg.数量 = -1 * Integer.Parse(strSpCount)
            Else
                rowSpcg.数量 = Integer.Parse(strSpCount)
            End If
            rowSpcg.操作员 = sUserMod.gVvUserInfo.VV_ID.ToString()
            rowSpcg.操作时间 = Now

            If spcgType = EnumKcbdType.入库 Then
                ' Inserting first and deleting afterwards means a failed insert never removes the
                ' earlier records. The delete also receives the new row's 操作ID.
                If sSpxxMod.sSpxx.InsertLocalSpcgByRow(rowSpcg) > 0 Then
                    ' A failed delete is only traced.
                    sSpxxMod.sSpxx.DeleteLocalSpcgBySpCzid(strSpCzid, rowSpcg.操作ID)
                    dsSpcgThis.商品采购.Add商品采购Row(rowSpcg)
                    ' Merge adds the row without clearing, so rows that the caller already holds
                    ' stay.
                    dsSpcgIn.Merge(dsSpcgThis)
                    Return 1
                Else
                    If Me.IsTesting = False Then MsgBox("很抱歉,保存失败", MsgBoxStyle.OkOnly, "提示")
                    Return 0
                End If
            ElseIf spcgType = EnumKcbdType.采购退货 Then
                ' A return uses its own insert call, InsertLocalSpcgThByRow, but follows the same
                ' insert-then-delete order.
                If sSpxxMod.sSpxx.InsertLocalSpcgThByRow(rowSpcg) > 0 Then
                    sSpxxMod.sSpxx.DeleteLocalSpcgBySpCzid(strSpCzid, rowSpcg.操作ID)
                    dsSpcgThis.商品采购.Add商品采购Row(rowSpcg)
                    dsSpcgIn.Merge(dsSpcgThis)
                    Return 1
                Else
                    If Me.IsTesting = False Then MsgBox("很抱歉,保存失败", MsgBoxStyle.OkOnly, "提示")
                    Return 0
                End If
            Else
                ' For types other than 入库 and 采购退货 nothing is inserted or deleted.
                Return 0
            End If
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            Return -1
        End Try
    End Function


    ''' <summary>
    ''' Returns 0 for an empty ID without touching the dataset, 1 when a local row is found and -1
    ''' on an exception. dsSpxxIn is passed ByVal: Clear empties the caller's object, but the
    ''' reassignment below does not change the caller's variable.
    ''' </summary>
    Public Function bizCgjhGetSpxxBySpCzid(ByVal strSpCzid As String, ByVal dsSpxxIn As libSpxx.dsSpxx) As clsTResult.rltSpcgSpxx
        ''' <summary>
        ''' 获取商品信息
        ''' </summary>
        Dim rltJhd As New clsTResult.rltSpcgSpxx
        If String.IsNullOrEmpty(strSpCzid) Then
            rltJhd.iReturn = 0
            Return rltJhd
        End If
        dsSpxxIn.Clear()
        Try
            dsSpxxIn = sSpxxMod.sSpxx.GetLocalSpxxByCzid(dsSpxxIn, strSpCzid)
            If sSpxxMod.sSpxx.IsNotRowNull(dsSpxxIn) Then
                Dim rowSpxx As libSpxx.dsSpxx.商品信息Row = dsSpxxIn.商品信息(0)

                sSpxxMod.sSpxx.GetDbSqlForSpxxCount(dsSpxxIn, rowSpxx.商品条码)

                ' When 商品简码 is null, the short code is made from the product name with
                ' clsTChn.GetPyAbbr.
                If rowSpxx.Is商品简码Null Then
                    rltJhd.strSpjm = clsTChn.GetPyAbbr(rowSpxx.商品名称)
                Else
                    rltJhd.strSpjm = rowSpxx.商品简码
                End If
                If Not rowSpxx.Is商品名称Null Then rltJhd.strSpmc = rowSpxx.商品名称
                If Not rowSpxx.Is商品条码Null Then
                    rltJhd.strSptm = rowSpxx.商品条码
                    ' The last purchase price is filled only when the barcode is present; it is
                    ' read by product ID and turned into text with CStr.
                    rltJhd.strScjj = CStr(sSpxxMod.sSpxx.GetLocalSpcgLastPriceBySpCzid(strSpCzid))
                End If

                If Not rowSpxx.Is商品单位Null Then rltJhd.strSpdw = rowSpxx.商品单位
                If Not rowSpxx.Is生产厂商Null Then rltJhd.strSccs = rowSpxx.生产厂商

                rltJhd.iReturn = 1
            End If
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            rltJhd.iReturn = -1
        End Try

        Return rltJhd
    End Function

#End Region

#End Region

#Region "业务方法POS"

#Region "POS销售"

    ''' <summary>
    ''' POS LedShow初始化
    ''' </summary>
    Public Function bizSpPosInitLedShow() As Integer

        ' Returns 1 only when the LED setting is exactly "True", Init succeeds and the online
        ' state call returns more than 0; the display then shows "0.00". rdbCOM1 "True" chooses
        ' Init(1), and any other value chooses Init(2). bEnable becomes True as soon as Init
        ' succeeds, even if showing the state fails. When the LED setting is off, bEnable is left
        ' as it was.
        Dim iReturn As Integer = 0
        If sSpxxMod.sCsb.GetGlobalParaMemo("cbkShowLED.Checked", libSpxx.clsTCsb.EffectRange.全部) = "True" Then
            If sSpxxMod.sCsb.GetGlobalParaMemo("rdbCOM1.Checked", libSpxx.clsTCsb.EffectRange.全部) = "True" Then
                If sSpxxMod.sLedShow.Init(1) Then
                    sSpxxMod.sLedShow.Connect()
                    sSpxxMod.sLedShow.bEnable = True
                    If sSpxxMod.sLedShow.ShowLEDState(libSpxx.clsTLED.LEDState.在线) > 0 Then
                        sSpxxMod.sLedShow.ShowLEDCurry("0.00")
                        iReturn = 1
                    End If
                Else
                    sSpxxMod.sLedShow.bEnable = False
                End If

            Else
                If sSpxxMod.sLedShow.Init(2) Then
                    sSpxxMod.sLedShow.Connect()
                    sSpxxMod.sLedShow.bEnable = True
                    If sSpxxMod.sLedShow.ShowLEDState(libSpxx.clsTLED.LEDState.在线) > 0 Then
                        sSpxxMod.sLedShow.ShowLEDCurry("0.00")
                        iReturn = 1
                    End If
                Else
                    sSpxxMod.sLedShow.bEnable = False
                End If
            End If
        End If
        Return iReturn
    End Function

#Region "POS销售检索商品"
    ''' <summary>
    ''' POS销售检索商品
    ''' </summary>
    Public Function bizSpPosGetSpxx(ByVal dsSpxxIn As libSpxx.dsSpxx, ByRef dsSpxsIn As libSpxx.dsSpxs, _
                                 ByVal strSpbm As String, _
                                 ByVal strSpSl As String, _
                                 ByVal strCzid As String, _
                                 ByVal iSpCount As Integer, _
                                 ByVal dSpSum As Decimal, ByVal strJe As String) As clsTResult.rltSpxxPos
        ' iAsk starts as Yes, so with no dialog (testing, or no question text) the caller is sent
        ' to price entry.
        Dim rltSpos As New clsTResult.rltSpxxPos
        Dim iAsk As Microsoft.VisualBasic.MsgBoxResult = MsgBoxResult.Yes
        Try
            ' dsSpxxIn is only checked here and handed to the remote path; the local search fills
            ' a fresh dataset, dsSpxxEx.
            If sSpxxMod.sSpxx.IsNotNull(dsSpxxIn) Then
                Dim dsSpxxEx As New libSpxx.dsSpxx
                Dim strAsk As String = ""
                dsSpxxEx.Merge(sSpxxMod.sSpxx.GetSpxxFindByBarCode(dsSpxxEx, strSpbm))

                sSpxxMod.sSpxx.GetDbSqlForSpxxCount(dsSpxxEx, strSpbm)
                If sSpxxMod.sSpxx.IsNotRowNull(dsSpxxEx) Then
                    rltSpos.strSaleStatus = "销售状态:销售状态"
                    rltSpos.bSaleStatus = True
                    ' With several matches no line is added: iReturn carries the match count, for
                    ' example 3, and bShowSpxxSelect asks the caller to choose.
                    If dsSpxxEx.商品信息.Rows.Count > 1 Then
                        rltSpos.bShowSpxxSelect = True
                        rltSpos.iReturn = dsSpxxEx.商品信息.Rows.Count
                    ElseIf dsSpxxEx.商品信息.Rows.Count > 0 Then
                        ' Exactly one match is added at once, after a price check.
                        Dim rowSpxx As libSpxx.dsSpxx.商品信息Row = dsSpxxEx.商品信息(0)

                        bizSpPosAddNewLocalSpxxRow(rowSpxx, dsSpxsIn, _
                                                             strSpSl, strCzid, iSpCount, dSpSum, strJe, rltSpos)
                    End If
                Else
                    ' A non-numeric barcode is not looked up online. The download setting counts as
                    ' on unless it is exactly "False". VB's And evaluates both sides.
                    If IsNumeric(strSpbm) AndAlso CDbl(strSpbm) > 10 And sSpxxMod.sCsb.GetGlobalParaMemo("ckbDownSpxx.Checked", libSpxx.clsTCsb.EffectRange.本门市) <> "False" Then
                        ' Example: a barcode of "6901234" with the setting unset goes online,
                        ' while "5" or "abc" goes straight to the add-new question.
                        bizSpPosGetRemoteSpxx(dsSpxxIn, dsSpxsIn, _
                                                strSpbm, strSpSl, strCzid, iSpCount, dSpSum, strJe, rltSpos)
                        If rltSpos.iReturn = 0 Then strAsk = rltSpos.strReturn
                    Else
                        strAsk = "未发现该商品,是否添加新商品?"
                        rltSpos.bDownloaded = False
                        rltSpos.iReturn = 0
                    End If
                    ' After the remote path strAsk holds its question; after an error it is empty,
                    ' so no question is shown and iAsk stays Yes.
                    If Not rltSpos.bDownloaded Then
                        ' Whenever nothing was downloaded, iReturn ends as 0, even after a remote
                        ' error; bShowSpxxPrice carries the user's answer.
                        rltSpos.iReturn = 0
                        If Not Me.IsTesting And strAsk.Length > 0 Then
                            iAsk = MsgBox(strAsk, MsgBoxStyle.YesNo, "示例销售系统")
                        End If
                        If iAsk = MsgBoxResult.Yes Then
                            rltSpos.bShowSpxxPrice = True
                        Else
                            rltSpos.bShowSpxxPrice = False
                        End If
                    End If
                End If
            Else
                ' -1 with a message when the product dataset was never initialised.
                rltSpos.strReturn = ("商品信息dsSpxx1未初始化")
                rltSpos.iReturn = -1
            End If

        Catch ex As Exception
            clsTTrace.TraceError(ex)
            rltSpos.strReturn = ("出错了:" & ex.Message)
            rltSpos.iReturn = -1
        End Try

        Return rltSpos
    End Function

    ''' <summary>
    ''' The sale line is appended only when the price step returns more than 0; a refused price
    ''' leaves the sale unchanged. The LED then shows strJe as passed in, not the new total. A
    ''' Nothing row gives -1.
    ''' </summary>
    Public Function bizSpPosAddNewLocalSpxxRow(ByVal rowSpxx As libSpxx.dsSpxx.商品信息Row, ByRef dsSpxsIn As libSpxx.dsSpxs, _
                                         ByVal strSpSl As String, ByVal strCzid As String, _
                                         ByRef iSpCount As Integer, ByRef dSpSum As Decimal, ByVal strJe As String _
                                         , ByRef rltIn As clsTResult.rltSpxxPos) As clsTResult.rltSpxxPos
        If Not IsNothing(rowSpxx) Then
            rltIn.iReturn = bizSpPosSetLocalSpxxNewPrice(rowSpxx)
            If rltIn.iReturn > 0 Then
                rltIn = bizSpPosAddNewRow(rowSpxx, dsSpxsIn, _
                                              strSpSl, strCzid, iSpCount, dSpSum, rltIn)
                bizSpPosSetLedShow(strJe)
            End If
        Else
            rltIn.iReturn = -1
        End If
        Return rltIn
    End Function
    ''' <summary>
    ''' Asks for a price when 预设售价 is null or zero. It returns 1 when a price is set, 0 when zero or
    ''' a negative price is typed, and -1 for anything non-numeric. A cancelled InputBox gives an
    ''' empty string, so it returns -1 with no message.
    ''' </summary>
    Private Function bizSpPosSetLocalSpxxNewPrice(ByRef rowSpxx As libSpxx.dsSpxx.商品信息Row) As Integer

        If IsNothing(rowSpxx) Then Return -1
        ' A null price is stored as 0 in the row, so the price check below and later reads see a
        ' number.
        If rowSpxx.Is预设售价Null Then rowSpxx.预设售价 = 0

        If rowSpxx.预设售价 = 0 Then

            Dim strInputContent As String = "请输入该商品的销售单价:" & vbCrLf & vbCrLf & "商品名称:" & rowSpxx.商品名称 & vbCrLf & "商品条码:" & rowSpxx.商品条码 & vbCrLf & "所属类别:" & rowSpxx.所属类别
            Dim strInputPrice As String
            If Me.IsTesting = False Then

                strInputPrice = InputBox(strInputContent, "价格设置", "0", -1, -1)
            Else
                strInputPrice = "10"
            End If
            ' Example: "0" or "-3" returns 0 with a warning; "12.5" becomes the new price.
            If IsNumeric(strInputPrice) AndAlso CDec(strInputPrice) <= 0 Then
                If Me.IsTesting = False Then MsgBox("价格设置有误，不可以为零，请重新设置", MsgBoxStyle.OkOnly, "提示")
                Return 0
            ElseIf IsNumeric(strInputPrice) Then
                Dim decNewPrice As Decimal = Decimal.Parse(strInputPrice)
                ' A 商品调价 row records the change with 原先售价 0. Earlier adjustments for the product
                ' are deleted before the new one is inserted, and then the product price is
                ' updated.
                Dim dsSptjLocal As New libSpxx.dsSptj
                Dim rowSptj As libSpxx.dsSptj.商品调价Row = dsSptjLocal.商品调价.New商品调价Row
                rowSptj.操作ID = sSpxxMod.sSpxx.GetCzID("311")
                rowSptj.门市编号 = sUserMod.gVvUserInfo.VV_ID.ToString
                rowSptj.预设售价 = decNewPrice
                rowSptj.原先售价 = 0
                rowSptj.商品条码 = rowSpxx.商品条码
                rowSptj.商品操作ID = rowSpxx.操作ID
                rowSptj.操作时间 = Now

                ' Failures in these three calls are only traced; the in-memory row still gets the
                ' price and 1 is returned, so the sale goes on.
                Try
                    sSpxxMod.sSpxx.DeleteLocalSptjBySpCzid(rowSptj.商品操作ID)
                    sSpxxMod.sSpxx.InsertLocalSptjByRow(rowSptj)
                    sSpxxMod.sSpxx.UpdateSpxxPriceByCzid(rowSpxx.操作ID, decNewPrice)
                Catch ex As Exception
                    clsTTrace.TraceError(ex)
                End Try

                rowSpxx.预设售价 = decNewPrice
                Return 1
            Else
                If Me.IsTesting = False And strInputPrice.Length > 0 Then MsgBox("输入有误，请重新输入", MsgBoxStyle.OkOnly, "提示")
                Return -1
            End If
        Else
            Return 1
        End If
    End Function
    Private Function bizSpPosAddNewRow(ByVal rowSpxx As libSpxx.dsSpxx.商品信息Row, ByRef dsSpxsIn As libSpxx.dsSpxs, _
                                            ByVal strSpsl As String, ByVal strCzid As String, _
                                            ByRef iSpCount As Integer, ByRef dSpSum As Decimal, ByRef rlt As clsTResult.rltSpxxPos) As clsTResult.rltSpxxPos
        Try
            ' The 商品条码 column is added at run time when the table lacks it, which is why it is set
            ' by name below.
            If Not dsSpxsIn.POS销售商品.Columns.Contains("商品条码") Then
                Dim colSptm As New DataColumn("商品条码", System.Type.GetType("System.String"))
                dsSpxsIn.POS销售商品.Columns.Add(colSptm)
            End If
            Dim rowSpxs As libSpxx.dsSpxs.POS销售商品Row = dsSpxsIn.POS销售商品.NewPOS销售商品Row
            Dim sCommLocal As New PCLASS_B001.pub.clsTComm
            ' The row count is read before the new row is added and is passed with the "XSP"
            ' prefix.
            rowSpxs.操作ID = sCommLocal.GetCZID("XSP", dsSpxsIn.POS销售商品.Rows.Count)
            rowSpxs.商品操作ID = rowSpxx.操作ID
            rowSpxs("商品条码") = rowSpxx.商品条码
            rowSpxs.商品名称 = rowSpxx.商品名称
            rowSpxs.销售单价 = rowSpxx.预设售价
            ' The discount rate is fixed at 1, so the discounted price equals 预设售价. Example: price
            ' 2.50 with quantity "3" gives a line total of 7.50, iSpCount grows by 3 and dSpSum by
            ' 7.50.
            rowSpxs.打折率 = 1
            rowSpxs.折后金额 = rowSpxx.预设售价 * 1
            ' A non-numeric quantity throws here, before the counters change or the row is added,
            ' so the totals stay as they were.
            rowSpxs.销售数量 = CDbl(Decimal.Parse(strSpsl))
            rowSpxs.销售总金额 = rowSpxs.折后金额 * rowSpxs.销售数量
            rowSpxs.销售操作ID = strCzid
            iSpCount += rowSpxs.销售数量
            rowSpxs.操作员 = sUserMod.gVvUserInfo.VV_ID.ToString
            rowSpxs.操作时间 = Now
            rowSpxs.CO_ID = sUserMod.gVvCoId
            rowSpxs.VV_ID = sUserMod.gVVUserID
            dSpSum += rowSpxs.销售总金额
            dsSpxsIn.POS销售商品.AddPOS销售商品Row(rowSpxs)
            ' The new row is last, so its index is Count - 1. iSpSl is always 1.
            rlt.iCurrentRowIndex = dsSpxsIn.POS销售商品.Rows.Count - 1
            rlt.dSpSum = dSpSum
            rlt.iSpSl = 1
            rlt.iReturn = 1
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            If Me.IsTesting = False Then MsgBox("出错了:" & ex.Message, MsgBoxStyle.Critical, "提示")
            rlt.iReturn = -1
        End Try
        Return rlt
    End Function
    ''' <summary>
    ''' Sums 销售总金额 over rows whose 是否不积分 is null or False. Example: lines of 10 (null), 5 (True) and
    ''' 3 (False) give 13.
    ''' </summary>
    Private Function bizSpPosHyxxGetHyjf(dsSpxsIn As libSpxx.dsSpxs) As Decimal
        Dim dHyjf As Decimal = 0
        For Each rowSpxs As libSpxx.dsSpxs.POS销售商品Row In dsSpxsIn.POS销售商品.Rows
            If Not rowSpxs.Is是否不积分Null Then
                If rowSpxs.是否不积分 Then
                Else
                    dHyjf += rowSpxs.销售总金额

                End If
            Else
                dHyjf += rowSpxs.销售总金额
            End If
        Next
        Return dHyjf
    End Function
    ''' <summary>
    ''' POS获取远程商品信息
    ''' </summary>
    Private Function bizSpPosGetRemoteSpxx(ByVal dsSpxxIn As libSpxx.dsSpxx, ByVal dsSpxsIn As libSpxx.dsSpxs, _
                                                ByVal strSpbm As String, _
                                                ByVal strSpSl As String, _
                                                ByVal strCzid As String, _
                                                ByVal iSpCount As Integer, _
                                                ByVal dSpSum As Decimal, ByVal strJe As String, _
                                                ByRef rlt As clsTResult.rltSpxxPos) As clsTResult.rltSpxxPos
        ' iSpCount and dSpSum are ByVal here, so the running total reaches callers only through
        ' rlt.dSpSum. A barcode that is not found, or a failed local copy, gives iReturn 0 with
        ' the question text in strReturn.
        Dim dsVwSpxxRemote As New libGSpxx.dsVwSpxx
        Dim strAsk As String
        Try
            ' Single quotes in the barcode are doubled before it goes into the filter text.
            dsVwSpxxRemote = sSpxxMod.sGSpxx.GetRemoteSpxx(dsVwSpxxRemote, "商品条码='" & Replace(strSpbm, "'", "''") & "'", 0)
            If dsVwSpxxRemote.VW_SPXX.Rows.Count > 0 Then
                Dim rowVwSpxx As libGSpxx.dsVwSpxx.VW_SPXXRow = dsVwSpxxRemote.VW_SPXX(0)

                If sSpxxMod.sSpxx.GetRemoteVwSpxxToLocal(dsVwSpxxRemote) > 0 Then
                    If Not (rowVwSpxx.Is商品名称Null Or rowVwSpxx.Is商品条码Null) Then
                        strAsk = "已下载商品:" & vbCrLf & "商品条码:" & rowVwSpxx.商品条码 & vbCrLf & "商品名称:" & rowVwSpxx.商品名称
                        If Me.IsTesting = False Then MsgBox(strAsk, MsgBoxStyle.OkOnly, "示例销售系统")
                    End If
                    Dim dsSpxxLocal As libSpxx.dsSpxx = New libSpxx.dsSpxx
                    ' The row is read back from local storage by the remote 操作ID, so the sale line
                    ' uses a local row. If no local row comes back, indexing (0) throws and the
                    ' catch returns -1.
                    Dim rowSpxx As libSpxx.dsSpxx.商品信息Row = sSpxxMod.sSpxx.GetLocalSpxxByCzid(dsSpxxLocal, rowVwSpxx.操作ID).商品信息(0)

                    bizSpPosAddNewLocalSpxxRow(rowSpxx, dsSpxsIn, _
                                               strSpSl, strCzid, iSpCount, dSpSum, strJe, rlt)
                    ' The download is recorded for the user whether or not the sale line was
                    ' added.
                    sUserMod.sVVUser.AddSpends_DownSpxxOne(sUserMod.gVvUserInfo.VV_ID.ToString, rowSpxx.商品条码)
                    ' iReturn stays the add step's result: 0 or -1 when the item was not added.
                    rlt.bDownloaded = True
                Else
                    strAsk = "添加网络商品不成功,是否添加新商品?"
                    rlt.strReturn = strAsk
                    rlt.bDownloaded = False
                    rlt.iReturn = 0
                End If
            Else
                strAsk = "未发现网络上该商品,是否添加新商品?"
                rlt.strReturn = strAsk
                rlt.bDownloaded = False
                rlt.iReturn = 0
            End If

        Catch ex As Exception
            PCLASS_B001.pub.clsTTrace.TraceError(ex)
            rlt.strReturn = "出错了:" & ex.Message
            rlt.iReturn = -1
        End Try
        Return rlt
    End Function
    ''' <summary>
    ''' POS设置Led显示数字
    ''' </summary>
    Private Function bizSpPosSetLedShow(ByVal strJe As String) As Integer
        ' bEnable is set only by bizSpPosInitLedShow. Returns 0 when the display is off, 1 when
        ' shown and -1 on an exception.
        If sSpxxMod.sLedShow.bEnable Then
            Try
                sSpxxMod.sLedShow.ShowLEDCurry(strJe)
                Return 1
            Catch ex As Exception
                PCLASS_B001.pub.clsTTrace.TraceError(ex)
                If Me.IsTesting = False Then MsgBox("出错了:" & ex.Message, MsgBoxStyle.OkOnly, "提示")
                Return -1
            End Try
        End If
        Return 0
    End Function
#End Region

    ''' <summary>
    ''' [Dmsg]:信息:POS打印指定销售单</summary>
    Private Function bizSpPosGetPrintStr(ByVal dsSpxsIn As libSpxx.dsSpxs) As String
        ' Needs at least one POS销售单 row; only the first one is printed, and an empty table throws
        ' to the caller.
        Dim rowPosxsd As libSpxx.dsSpxs.POS销售单Row = dsSpxsIn.POS销售单(0)
        Dim strPrint As String
        Dim strSptm, strPrnTitle, strTail As String

        strPrnTitle = sSpxxMod.sCsb.GetGlobalParaMemo("txtPosPrnTitle.Text", libSpxx.clsTCsb.EffectRange.本门市)
        strTail = sSpxxMod.sCsb.GetGlobalParaMemo("txtPosPrnTail.Text", libSpxx.clsTCsb.EffectRange.本门市)

        ' An empty title setting falls back to the fixed shop header.
        If strPrnTitle.Length > 0 Then
            strPrint = strPrnTitle & vbCrLf
        Else
            strPrint = "               示例商店" & vbCrLf
        End If
        strPrint += "VV号:" & sUserMod.gVvUserInfo.VV_ID.ToString & "  " & Now.ToString("yyyy-MM-dd HH:mm") & vbCrLf
        ' The sale number is printed with every "XSD" removed from the ID.
        strPrint += "销售单号:" & rowPosxsd.操作ID.Replace("XSD", "") & vbCrLf

        strPrint += "条码/品名  数量  单价  金额" & vbCrLf
        strPrint += "...................................." & vbCrLf

        Dim iSpCount As Integer = dsSpxsIn.POS销售商品.Rows.Count
        Dim dPrintSpCount As Double = 0
        For iPosSpSl As Integer = 0 To iSpCount - 1
            Dim rowPosxs As libSpxx.dsSpxs.POS销售商品Row = dsSpxsIn.POS销售商品(iPosSpSl)
            ' The barcode is looked up again by 商品操作ID instead of being read from the row's 商品条码
            ' column.
            strSptm = sSpxxMod.sSpxx.GetLocalSpxxSptmByCzid(rowPosxs.商品操作ID)
            ' Barcodes longer than 6 characters print as "*" plus their last 6, so "6901234567890"
            ' prints as "*567890"; shorter ones are padded to 7. The second line pads quantity,
            ' discounted price and line total to 8 characters each.
            If strSptm.Length > 6 Then

                strPrint += "*" & (strSptm.Substring(strSptm.Length - 6)) & " " & rowPosxs.商品名称 & "" & vbCrLf & " " & rowPosxs.销售数量.ToString.PadLeft(8) & rowPosxs.折后金额.ToString("F").PadLeft(8) & rowPosxs.销售总金额.ToString("F").PadLeft(8) & vbCrLf
            Else
                strPrint += strSptm.PadRight(7) & " " & rowPosxs.商品名称 & "" & vbCrLf & " " & rowPosxs.销售数量.ToString.PadLeft(8) & rowPosxs.折后金额.ToString("F").PadLeft(8) & rowPosxs.销售总金额.ToString("F").PadLeft(8) & vbCrLf
            End If
            ' 件数 adds up quantities, not lines: lines of 2 and 1.5 print 3.5.
            dPrintSpCount += rowPosxs.销售数量

        Next
        strPrint += "...................................." & vbCrLf
        ' The total printed is the order's 应付金额, not the sum of the line totals.
        strPrint += "件数:" & dPrintSpCount.ToString & "   实收总额:" & rowPosxsd.应付金额.ToString("F") & vbCrLf

        strPrint += "购物消费凭证，敬请妥善保管" & vbCrLf


        If strTail.Length > 0 Then
            strPrint += strTail & vbCrLf & "." & vbCrLf
        End If

        ' The receipt ends with three lines that each hold a dot.
        strPrint += vbCrLf & ". " & vbCrLf & ". " & vbCrLf & ". "


        Return strPrint
    End Function


#End Region

#End Region

End Class
