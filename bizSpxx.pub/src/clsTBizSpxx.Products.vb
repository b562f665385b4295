' Business operations on local product records: filtering by category, filling category lists into
' check list boxes and tree views, reading one product's details by its operation id, saving a
' price adjustment, writing empty Excel or CSV import templates, and importing product rows. An
' import runs in three steps: one of the two import methods loads a file into table 0 of a
' DataSet, with string columns named after the header row. bizSpxxImportSpxxShowFields then offers
' those column names in the mapping combo boxes and preselects them by keyword.
' bizSpxxImportSpxxIntoDb reads each row through the chosen column names and inserts new products.
' Data access goes through sSpxxMod, and IsTesting replaces file dialogs with fixed paths and
' suppresses message boxes.
Imports System.Windows.Forms
Imports libLog.pub
Imports bizUser.PUB    '定义业务层
Imports PCLASS_B001.pub
Imports PCLASS_C001.pub

Imports libSpxx
Imports libSpxx.dsSpxx     'dataset
Imports libSpxx.dsSptj
Imports libSpxx.dsCsb
Imports libSpxx.pub

Partial Public Class clsTBizSpxx

    ''' <summary>
    ''' Filters the caller's dataset in place by category node text and returns -1 after logging any
    ''' exception.
    ''' </summary>
    Public Function bizSpxxGetSpxxFilterByTreeNode(ByVal strNode As String, ByRef dsSpxxIn As dsSpxx) As Integer
        Try
            ' Any node whose text contains this marker returns 0 and leaves the dataset untouched.
            If strNode.Contains("所有类别") Then
                Return 0
            End If
            ' This node selects products whose category is empty or null, and it is the only
            ' branch that returns a row count.
            If strNode = "其它" Then
                dsSpxxIn.Clear()
                dsSpxxIn = sSpxxMod.sSpxx.GetQryLocalSpxx(dsSpxxIn, " ((所属类别='') or (所属类别 is null)) ")
            Else
                dsSpxxIn.Clear()
                ' Single quotes are doubled so a category such as O'Brien becomes 所属类别='O''Brien'
                ' and cannot end the literal early. The query result replaces the caller's dataset
                ' reference, because the parameter is ByRef.
                dsSpxxIn = sSpxxMod.sSpxx.GetQryLocalSpxx(dsSpxxIn, " 所属类别='" & strNode.Replace("'", "''") & "'")

                ' After a named-category filter, the result is 1 whether or not any rows matched;
                ' callers must count the rows themselves.
                Return 1
            End If
            If sSpxxMod.sSpxx.IsNotRowNull(dsSpxxIn) = True Then
                Return dsSpxxIn.商品信息.Rows.Count
            Else
                Return 0
            End If
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Lists each category and its product count as an item of the check list box, counting only
    ''' products with barcodes longer than 10 characters. Returns the item count, or -1 on error.
    ''' </summary>
    Public Function bizSpxxGetLocalSplbSumToCheckListBox(ByVal clbIn As System.Windows.Forms.CheckedListBox) As Integer
        Dim dsCsbTemp As New dsCsb
        Dim dsTemp As New DataSet
        Dim I As Integer
        Dim strFilter As String
        strFilter = " len(商品条码)>10 "
        Try
            '获取指定信息
            dsTemp = sSpxxMod.sSpxx.GetLocalSpxxSplbCount(dsTemp, strFilter)
            Dim rowTemp As 参数表Row

            ' Each result row becomes a parameter row whose id and code are its index, so the
            ' first category gets CS_ID 0 and code "0".
            For I = 0 To dsTemp.Tables("商品信息").Rows.Count - 1
                rowTemp = dsCsbTemp.参数表.New参数表Row
                rowTemp.CS_ID = I
                rowTemp.CS_TypeCode = "1"
                rowTemp.CS_TypeName = "商品类别"
                rowTemp.CS_ParaCode = I.ToString
                ' The display text is the first column followed by the second column in
                ' parentheses, so a row ("饮料", 12) shows as 饮料(12).
                rowTemp.CS_ParaName = dsTemp.Tables("商品信息").Rows(I).Item(0).ToString & "(" & dsTemp.Tables("商品信息").Rows(I).Item(1).ToString & ")"
                dsCsbTemp.参数表.Add参数表Row(rowTemp)
            Next
            Dim cwTemp As New clsTCombo
            cwTemp.SetComboBox(dsCsbTemp, clbIn, "商品类别")
            Return clbIn.Items.Count
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Same category-and-count listing as the check list box version, but with no barcode
    ''' restriction, and the output goes into a tree view.
    ''' </summary>
    Public Function bizSpxxGetLocalSplbSumToTreeView(ByRef tvIn As TreeView) As Integer
        Dim dsCsbTemp As New dsCsb
        Dim dsTemp As New DataSet
        Dim I As Integer
        Dim strFilter As String
        strFilter = " 1=1 "
        Try
            '获取指定信息
            dsTemp = sSpxxMod.sSpxx.GetLocalSpxxSplbCount(dsTemp, strFilter)
            Dim rowTemp As 参数表Row

            For I = 0 To dsTemp.Tables("商品信息").Rows.Count - 1
                rowTemp = dsCsbTemp.参数表.New参数表Row
                rowTemp.CS_ID = I
                rowTemp.CS_TypeCode = "1"
                rowTemp.CS_TypeName = "商品类别"
                rowTemp.CS_ParaCode = I.ToString
                rowTemp.CS_ParaName = dsTemp.Tables("商品信息").Rows(I).Item(0).ToString & "(" & dsTemp.Tables("商品信息").Rows(I).Item(1).ToString & ")"
                dsCsbTemp.参数表.Add参数表Row(rowTemp)
            Next
            ' Existing nodes are removed first so repeated calls do not stack old categories under
            ' new ones.
            tvIn.Nodes.Clear()
            clsTTree.SetCsbTreeView(dsCsbTemp, tvIn, "商品类别")
            tvIn.ExpandAll()
            ' GetNodeCount(True) counts nodes at every depth, so any child nodes built by
            ' SetCsbTreeView are counted too.
            Return tvIn.GetNodeCount(True)
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Collects one product's details into a result structure, with iReturn set to 1 when found, 0
    ''' when not found or the id is too short, and -1 on error.
    ''' </summary>
    Public Function bizSpxxGetSpxxBySpCzid(ByVal strCzid As String) As clsTResult.rltSpxxSpxx
        Dim rltTemp As New clsTResult.rltSpxxSpxx
        Dim dsSpxxTemp As New dsSpxx
        ' Ids shorter than 18 characters are rejected without a lookup.
        If strCzid.Length < 18 Then
            rltTemp.iReturn = 0
            Return rltTemp
        End If

        Try
            dsSpxxTemp = sSpxxMod.sSpxx.GetLocalSpxxByCzid(dsSpxxTemp, strCzid)
            If sSpxxMod.sSpxx.IsNotRowNull(dsSpxxTemp) Then
                ' Only the first matching row is read.
                Dim rowTemp As dsSpxx.商品信息Row = dsSpxxTemp.商品信息(0)
                sSpxxMod.sSpxx.GetDbSqlForSpxxCount(dsSpxxTemp, rowTemp.商品条码)

                ' With no stored short code, one is built from the pinyin abbreviation of the
                ' product name.
                If rowTemp.Is商品简码Null = True Then
                    rltTemp.strSpjm = clsTChn.GetPyAbbr(rowTemp.商品名称)
                Else
                    rltTemp.strSpjm = rowTemp.商品简码

                End If
                If rowTemp.Is商品名称Null = False Then
                    rltTemp.strSpmc = rowTemp.商品名称
                End If
                If rowTemp.Is商品条码Null = False Then
                    rltTemp.strSptm = rowTemp.商品条码
                End If
                If rowTemp.Is商品单位Null = False Then
                    rltTemp.strSpdw = rowTemp.商品单位
                End If
                If rowTemp.Is生产厂商Null = False Then
                    rltTemp.strSccs = rowTemp.生产厂商
                End If

                ' A missing preset sale price is reported as "0", not left empty.
                If rowTemp.Is预设售价Null = False Then
                    rltTemp.strYssj = rowTemp.预设售价
                Else
                    rltTemp.strYssj = "0"
                End If

                ' Stock, reference price and last purchase price come from three separate lookups
                ' keyed by the same operation id, not from the product row.
                rltTemp.strKcsl = sSpxxMod.sSpxx.GetCurKcslBySpczid(strCzid)

                rltTemp.strCkjj = sSpxxMod.sSpxx.GetLocalSpxxPrice(strCzid)

                rltTemp.strScjj = sSpxxMod.sSpxx.GetLocalSpcgLastPriceBySpCzid(strCzid)

                rltTemp.iReturn = 1
            Else
                rltTemp.iReturn = 0
            End If
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            rltTemp.iReturn = -1
        End Try

        Return rltTemp

    End Function

    ''' <summary>
    ''' Records a price change for one product and applies it to the product record. Returns 1 on
    ''' success, 0 if the insert reports no rows, and -1 if any step throws, including a new price
    ''' that Decimal.Parse rejects.
    ''' </summary>
    Public Function bizSpxxSetSptjSaveTjxx(ByVal strCzid As String, ByVal strNewPrice As String) As Integer

        Dim dsSptjTemp As New dsSptj

        Dim rltTempSpxx As New clsTResult.rltSpxxSpxx
        Try
            rltTempSpxx = bizSpxxGetSpxxBySpCzid(strCzid)
            Dim rtTemp As dsSptj.商品调价Row = dsSptjTemp.商品调价.New商品调价Row

            ' Every adjustment gets a fresh operation id from the "311" sequence, the same call
            ' the import uses for new products.
            rtTemp.操作ID = sSpxxMod.sSpxx.GetCzID("311")

            rtTemp.门市编号 = sUserMod.gVvUserInfo.VV_ID.ToString

            rtTemp.预设售价 = Decimal.Parse(strNewPrice)
            ' The old price is the reference price from bizSpxxGetSpxxBySpCzid, or 0 when that
            ' text is empty.
            If rltTempSpxx.strCkjj.Length > 0 Then
                rtTemp.原先售价 = Decimal.Parse(rltTempSpxx.strCkjj)
            Else
                rtTemp.原先售价 = 0D
            End If

            rtTemp.商品操作ID = strCzid
            rtTemp.商品条码 = rltTempSpxx.strSptm

            rtTemp.操作时间 = Now

            ' Earlier adjustments for this product are deleted before the insert, so the new row
            ' takes their place.
            sSpxxMod.sSpxx.DeleteLocalSptjBySpCzid(rtTemp.商品操作ID)
            If sSpxxMod.sSpxx.InsertLocalSptjByRow(rtTemp) > 0 Then
                ' The product's own price is changed only after the adjustment row has been
                ' stored.
                sSpxxMod.sSpxx.UpdateSpxxPriceByCzid(rtTemp.商品操作ID, rtTemp.预设售价)
                Return 1
            Else
                MsgBox("很抱歉,保存失败", MsgBoxStyle.OkOnly, "提示")
                Return 0
            End If
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Builds an IN filter from the checked category nodes, or returns an empty string when nothing
    ''' is checked or an error occurs.
    ''' </summary>
    Private Function bizSpxxGetQrySqlByTreeView(ByVal tvIn As TreeView) As String
        Dim strFilter As String = ""
        Try
            Dim strNodes As String = clsTTree.GetTreeViewAllCheckedNodeText(tvIn)
            If strNodes.Length > 0 Then
                ' The last three characters of the joined text are dropped, so the joined text
                ' must already hold the quote-comma-quote separators. For example, A','B','
                ' becomes A','B, and the filter reads 所属类别 in ('A','B').
                strNodes = strNodes.Remove(strNodes.Length - 3, 3)
                strFilter += " 所属类别 in ('" & strNodes & "') "
            Else
                MsgBox("请选择商品类别", MsgBoxStyle.OkOnly, "零售管理平台")
                strFilter = ""
            End If
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            strFilter = ""
        End Try

        Return strFilter
    End Function

    ''' <summary>
    ''' Fills a combo box with the parameter rows of one type name and returns the item count. The
    ''' box is cleared before the Try, so it is emptied even if loading fails.
    ''' </summary>
    Public Function bizSpxxGetComboBoxByCsb(ByVal cbxIn As System.Windows.Forms.ComboBox, ByVal strTypeName As String) As Integer

        Dim cwTemp As New libSpxx.clsTCombo
        Dim dsCsbTemp As New dsCsb

        cbxIn.Items.Clear()
        Try
            dsCsbTemp = sSpxxMod.sCsb.GetCsbFilterByTypeName(dsCsbTemp, strTypeName)

            cwTemp.SetComboBox(dsCsbTemp, cbxIn, strTypeName)

            Return cbxIn.Items.Count
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Writes an Excel template holding only the header row. Returns 1 when written, 0 when the
    ''' dialog is cancelled or gives no name, and -1 when Excel automation fails.
    ''' </summary>
    Public Function bizSpxxExportSpxxMbForXls() As Integer

        Dim strFileName As String
        Dim dlgTemp As New SaveFileDialog
        ' In test mode no dialog is shown and the file name has no directory part.
        If IsTesting = False Then
            dlgTemp.OverwritePrompt = False
            dlgTemp.FileName = "商品信息"
            dlgTemp.Filter = "Excel文件 (*.xls)|*.xls|All files (*.*)|*.*"
            dlgTemp.FilterIndex = 1
            dlgTemp.RestoreDirectory = True       '保存或打开后是否恢复到"当前目录". 默认为true.
            If dlgTemp.ShowDialog = Windows.Forms.DialogResult.Cancel Then
                Return 0
            End If
            If dlgTemp.FileName = Nothing Then
                If IsTesting = False Then MsgBox("请指定要导出的excel文件", MsgBoxStyle.OkOnly + MsgBoxStyle.Information, "提示")
                Return 0
            End If
            strFileName = dlgTemp.FileName
        Else
            strFileName = "商品信息模板.xls"

        End If

        Try
            Dim xlaPceAppication As Microsoft.Office.Interop.Excel.Application
            Dim xlbPceWorkbooks As Microsoft.Office.Interop.Excel.Workbook
            Dim xlwPceWorksheet As Microsoft.Office.Interop.Excel.Worksheet

            xlaPceAppication = New Microsoft.Office.Interop.Excel.ApplicationClass
            xlbPceWorkbooks = xlaPceAppication.Application.Workbooks.Add
            xlwPceWorksheet = xlbPceWorkbooks.Application.Worksheets.Item(1)
            ' These eight headers, in the same order as the CSV template, each contain the keyword
            ' that bizSpxxImportSpxxShowFields looks for. For example, 参考进价 contains 进价.
            xlwPceWorksheet.Cells(1, 1).value = "商品条码"
            xlwPceWorksheet.Cells(1, 2).value = "商品名称"
            xlwPceWorksheet.Cells(1, 3).value = "所属类别"
            xlwPceWorksheet.Cells(1, 4).value = "商品规格"
            xlwPceWorksheet.Cells(1, 5).value = "商品单位"

            xlwPceWorksheet.Cells(1, 6).value = "商品颜色"
            xlwPceWorksheet.Cells(1, 7).value = "参考进价"

            xlwPceWorksheet.Cells(1, 8).value = "参考售价"

            ' The worksheet is saved to the chosen path, and then the active workbook is closed.
            xlwPceWorksheet.SaveAs(strFileName)
            xlaPceAppication.ActiveWorkbook.Close()

            xlwPceWorksheet = Nothing
            xlbPceWorkbooks = Nothing
            xlaPceAppication = Nothing

            If IsTesting = False Then MsgBox("成功导出商品信息模板", MsgBoxStyle.OkOnly + MsgBoxStyle.Information, "提示")
            Return 1
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            If IsTesting = False Then MsgBox("商品信息模板导出失败,请检查本机是否安装Microsoft Office 2010", MsgBoxStyle.Information, "提示")
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Writes a CSV template holding only the header line, with the same return values as the Excel
    ''' version.
    ''' </summary>
    Public Function bizSpxxExportSpxxMbForCsv() As Integer

        Dim strFileName As String
        Dim dlgTemp As New SaveFileDialog
        If IsTesting = False Then
            dlgTemp.OverwritePrompt = False
            dlgTemp.FileName = "商品信息"
            dlgTemp.Filter = "CSV逗号分隔(*.csv)|*.csv"
            dlgTemp.FilterIndex = 1               ' 设定文件的类型过滤为csv
            dlgTemp.RestoreDirectory = True       '保存或打开后是否恢复到"当前目录". 默认为true.
            If dlgTemp.ShowDialog = Windows.Forms.DialogResult.Cancel Then
                Return 0
            End If
            If dlgTemp.FileName = Nothing Then
                If IsTesting = False Then MsgBox("请指定要导出的CSV文件", MsgBoxStyle.OkOnly, "提示")
                Return 0
            End If
            strFileName = dlgTemp.FileName
        Else
            ' In test mode the template goes into the application's local folder.
            strFileName = AppInfo.strLocalAppPath & "\商品信息模板.csv"

        End If

        '将标题行保存到csv文件的第一行
        Dim strTitle As String = "商品条码,商品名称,所属类别,商品规格,商品单位,商品颜色,参考进价,参考售价"
        Try
            ' WriteAllLines replaces any existing file, and OverwritePrompt is off, so the user is
            ' not warned.
            IO.File.WriteAllLines(strFileName, {strTitle})
            If IsTesting = False Then MsgBox("成功导出商品信息模板文件:" & strFileName, MsgBoxStyle.OkOnly, "提示")
            Return 1
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            If IsTesting = False Then MsgBox("商品信息模板导出失败", MsgBoxStyle.Information, "提示")
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Loads the first worksheet of an Excel file into table 0 of the caller's dataset. Returns 1
    ''' if rows were loaded, 0 if none were, and -1 on error.
    ''' </summary>
    Public Function bizSpxxImportSpxxFromXls(ByVal strFileName As String, ByRef dsDataIn As DataSet) As Integer

        Try
            Dim xlaPceAppication As New Microsoft.Office.Interop.Excel.ApplicationClass
            Dim xlwPceWorksheet As Microsoft.Office.Interop.Excel.Worksheet
            ' The worksheet size comes from UsedRange, so the row and column counts are those of
            ' the used block.
            xlwPceWorksheet = xlaPceAppication.Workbooks.Open(strFileName).Worksheets.Item(1)
            Dim iRows As Integer = xlwPceWorksheet.UsedRange.Rows.Count
            Dim iCols As Integer = xlwPceWorksheet.UsedRange.Columns.Count
            '第一行是各列的标题
            dsDataIn.Clear()
            ' A table named SPXX is created only when the dataset has none. Otherwise the existing
            ' first table is cleared and its columns rebuilt.
            If dsDataIn.Tables.Count = 0 Then dsDataIn.Tables.Add("SPXX")
            dsDataIn.Tables(0).Columns.Clear()
            For J As Integer = 1 To iCols
                ' Row 1 supplies the column names. Two identical headers make Columns.Add throw,
                ' so the whole import returns -1.
                dsDataIn.Tables(0).Columns.Add(New DataColumn(CStr(xlwPceWorksheet.Cells(1, J).value)))
            Next
            '分析第二行到第N行
            For I As Integer = 2 To iRows
                ' Data rows start at row 2, and every cell is stored as its string value.
                Dim rowNewTemp As DataRow = dsDataIn.Tables(0).NewRow
                For J As Integer = 1 To iCols
                    rowNewTemp(J - 1) = Convert.ToString(xlwPceWorksheet.Cells(I, J).value)
                Next
                dsDataIn.Tables(0).Rows.Add(rowNewTemp)
            Next
            xlaPceAppication.ActiveWorkbook.Close()

            If sSpxxMod.sSpxx.IsNotRowNull(dsDataIn) Then
                Return 1
            Else
                Return 0
            End If
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Loads a CSV file into table 0 of the caller's dataset. The path is ByRef: outside test mode
    ''' it is replaced by the path the user picks, and in test mode the caller's path is read as
    ''' given.
    ''' </summary>
    Public Function bizSpxxImportSpxxFromCsv(ByRef strFileName As String, ByRef dsDataIn As DataSet) As Integer

        Dim dlg As OpenFileDialog = New OpenFileDialog()
        Dim strTitles() As String
        Dim arrFileLines() As String
        Dim encCsv As System.Text.Encoding
        Dim colTemp As DataColumn
        ' A cancelled dialog or a blank file name returns 0 before any file is read.
        If IsTesting = False Then
            dlg.InitialDirectory = AppInfo.strLocalAppPath
            dlg.Filter = "CSV逗号分隔(*.csv)|*.csv"
            dlg.FilterIndex = 2
            dlg.RestoreDirectory = True       '保存或打开后是否恢复到"当前目录". 默认为true.
            If dlg.ShowDialog = Windows.Forms.DialogResult.Cancel Then
                Return 0
            End If

            If dlg.FileName = Nothing Then
                If IsTesting = False Then MsgBox("请选择要导入的CSV文件", MsgBoxStyle.OkOnly, "提示")
                Return 0
            End If
            strFileName = dlg.FileName
        End If

        Try
            '独立分析各行
            encCsv = sComm.DetectFileEncoding(strFileName)
            ' The file is decoded with the encoding detected from its content, and then read as
            ' whole lines.
            arrFileLines = System.IO.File.ReadAllLines(strFileName, encCsv)
            '分析第一行，将各列转变成datatable的columns字段
            strTitles = arrFileLines(0).Split(","c)
            ' Table handling matches the Excel import: SPXX is created if no table exists, and
            ' otherwise the first table's data and columns are replaced by the header line's
            ' names.
            dsDataIn.Clear()
            If dsDataIn.Tables.Count = 0 Then dsDataIn.Tables.Add("SPXX")
            dsDataIn.Tables(0).Columns.Clear()
            For Each itmTemp As String In strTitles

                colTemp = New DataColumn(itmTemp)
                dsDataIn.Tables(0).Columns.Add(colTemp)
            Next
            '分析第二行到第N行
            If arrFileLines.Length > 1 Then
                Dim strFileCurLine As String
                Dim arrCurColData() As String
                For I = 1 To arrFileLines.Length - 1
                    strFileCurLine = arrFileLines(I)
                    ' Each comma starts a new field, and quotes get no special treatment.
                    arrCurColData = strFileCurLine.Split(","c)
                    Dim rowNewTemp As DataRow
                    rowNewTemp = dsDataIn.Tables(0).NewRow
                    ' ItemArray fills the columns from the left. A line with fewer fields leaves
                    ' the remaining columns at their defaults, and a line with more fields than
                    ' columns throws, ending the import with -1.
                    rowNewTemp.ItemArray = arrCurColData
                    dsDataIn.Tables(0).Rows.Add(rowNewTemp)
                Next

            End If

            ' 1 means at least one data row was loaded.
            If sSpxxMod.sSpxx.IsNotRowNull(dsDataIn) Then
                Return 1
            Else
                Return 0
            End If
        Catch ex As Exception
            clsTTrace.TraceError(ex)
            Return -1
        End Try

    End Function

    ''' <summary>
    ''' Adds every imported column name to each of the eight mapping combo boxes and preselects one
    ''' for each field by keyword. Returns 1 if the data has rows, 0 if not, and -1 without logging
    ''' on error.
    ''' </summary>
    Public Function bizSpxxImportSpxxShowFields(ByVal dsDataIn As dataset, ByVal cbxSptm As System.Windows.Forms.ComboBox, ByVal cbxSpdw As System.Windows.Forms.ComboBox, ByVal cbxSpgg As System.Windows.Forms.ComboBox, ByVal cbxSpjj As System.Windows.Forms.ComboBox, ByVal cbxSplb As System.Windows.Forms.ComboBox, ByVal cbxSpmc As System.Windows.Forms.ComboBox, ByVal cbxSpsj As System.Windows.Forms.ComboBox, ByVal cbxSpys As System.Windows.Forms.ComboBox) As Integer
        Dim iDsDatacols, I As Integer
        Dim strColName As String
        Try
            If sSpxxMod.sSpxx.IsNotRowNull(dsDataIn) Then
                iDsDatacols = dsDataIn.Tables(0).Columns.Count
                ' The boxes are not cleared here, so calling this twice lists each column twice.
                For I = 0 To iDsDatacols - 1
                    strColName = dsDataIn.Tables(0).Columns(I).ColumnName
                    cbxSptm.Items.Add(strColName)
                    cbxSpmc.Items.Add(strColName)
                    cbxSplb.Items.Add(strColName)
                    cbxSpgg.Items.Add(strColName)
                    cbxSpdw.Items.Add(strColName)
                    cbxSpys.Items.Add(strColName)
                    cbxSpjj.Items.Add(strColName)
                    cbxSpsj.Items.Add(strColName)
                    ' A box takes the last column whose name contains its keyword. With the
                    ' template headers, 商品名称 is chosen for the name box and 参考售价 for the sale
                    ' price box.
                    If strColName.Contains("名称") Then cbxSpmc.Text = strColName
                    If strColName.Contains("条码") Then cbxSptm.Text = strColName
                    If strColName.Contains("类别") Then cbxSplb.Text = strColName
                    If strColName.Contains("规格") Then cbxSpgg.Text = strColName
                    If strColName.Contains("单位") Then cbxSpdw.Text = strColName
                    If strColName.Contains("颜色") Then cbxSpys.Text = strColName
                    If strColName.Contains("进价") Then cbxSpjj.Text = strColName
                    If strColName.Contains("售价") Then cbxSpsj.Text = strColName
                Next

                Return 1
            Else
                Return 0
            End If
        Catch ex As Exception

            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Inserts each imported row that has a new barcode as a product, reading fields through the
    ''' column names chosen in the combo boxes. Failed rows are listed in the result box, and a
    ''' summary of saved, failed and existing rows is shown.
    ''' </summary>
    Public Function bizSpxxImportSpxxIntoDb(ByVal dsDataIn As dataset, ByVal tspIn As System.Windows.Forms.ToolStripProgressBar, ByVal txtResult As System.Windows.Forms.RichTextBox, ByVal cbxSptm As System.Windows.Forms.ComboBox, ByVal cbxSpdw As System.Windows.Forms.ComboBox, ByVal cbxSpgg As System.Windows.Forms.ComboBox, ByVal cbxSpjj As System.Windows.Forms.ComboBox, ByVal cbxSplb As System.Windows.Forms.ComboBox, ByVal cbxSpmc As System.Windows.Forms.ComboBox, ByVal cbxSpsj As System.Windows.Forms.ComboBox, ByVal cbxSpys As System.Windows.Forms.ComboBox) As Integer
        Dim strResult As String = ""
        Dim strResultShow As String = ""
        Dim dsSpxxTemp As New dsSpxx
        Dim dsSpxxSptm As New dsSpxx
        Dim iExist, iFailSave, iSaveRows As Integer
        ' The progress bar rises by 1 per row and wraps back to 0 after 100, so it shows activity
        ' rather than a share of the rows done.
        tspIn.Value = 0

        Try
            For Each rowTemp As DataRow In dsDataIn.Tables(0).rows
                '增加对商品条码唯一性的验证
                Dim rowNewTemp As dsSpxx.商品信息Row
                rowNewTemp = dsSpxxTemp.商品信息.New商品信息Row

                If tspIn.Value >= 100 Then
                    tspIn.Value = 0
                Else
                    tspIn.Value += 1
                End If
                ' The tooltip is set before the current row is handled, so it shows the rows
                ' finished so far.
                tspIn.ToolTipText = iSaveRows + iFailSave
                Try

                    ' Rows with no barcode column chosen are skipped without being counted as
                    ' saved, failed or existing.
                    If cbxSptm.Text.Length = 0 OrElse IsNothing(rowTemp.Item(cbxSptm.Text)) Then
                        Continue For
                    Else
                        rowNewTemp.商品条码 = rowTemp.Item(cbxSptm.Text.Trim)
                    End If
                    ' Only barcodes not already in the local product data are inserted. Known
                    ' barcodes are counted in iExist and left unchanged.
                    If sSpxxMod.sSpxx.IsExistLocalSpxxFindByBarcode(rowNewTemp.商品条码) = False Then
                        rowNewTemp.操作ID = sSpxxMod.sSpxx.GetCzID("311")

                        If cbxSpdw.Text.Length > 0 Then rowNewTemp.商品单位 = rowTemp.Item(cbxSpdw.Text)
                        If cbxSpgg.Text.Length > 0 Then rowNewTemp.规格型号 = rowTemp.Item(cbxSpgg.Text)
                        ' Purchase and sale prices are set only when their column is chosen and the
                        ' cell is numeric; otherwise they stay unset.
                        If cbxSpjj.Text.Length > 0 AndAlso IsNumeric(rowTemp.Item(cbxSpjj.Text.Trim)) Then rowNewTemp.预设进价 = rowTemp.Item(cbxSpjj.Text)
                        If cbxSplb.Text.Length > 0 Then rowNewTemp.所属类别 = rowTemp.Item(cbxSplb.Text)

                        ' Without a name column the row is skipped uncounted, after an operation
                        ' id has already been taken for it.
                        If cbxSpmc.Text.Length > 0 Then
                            rowNewTemp.商品名称 = rowTemp.Item(cbxSpmc.Text)
                        Else
                            Continue For
                        End If
                        If cbxSpsj.Text.Length > 0 AndAlso IsNumeric(rowTemp.Item(cbxSpsj.Text.Trim)) Then rowNewTemp.预设售价 = rowTemp.Item(cbxSpsj.Text.Trim)
                        If cbxSpys.Text.Length > 0 Then rowNewTemp.商品颜色 = rowTemp.Item(cbxSpys.Text)

                        ' A zero result from the insert counts as a failure, and the row's barcode
                        ' and name are added to the result text.
                        If sSpxxMod.sSpxx.InsertLocalSpxxByRow(rowNewTemp) > 0 Then
                            iSaveRows += 1
                        Else
                            strResultShow += "失败:" & rowNewTemp.商品条码 & ":" & rowNewTemp.商品名称 & vbCrLf
                            iFailSave += 1
                        End If
                    Else

                        iExist += 1
                    End If
                Catch ex As Exception
                    ' A failing row is logged, listed and counted in iFailSave, and the loop goes on.
                    clsTTrace.TraceError(ex)
                    iFailSave += 1

                    strResultShow += "失败:" & ex.Message
                End Try
            Next

            txtResult.Clear()
            txtResult.Text = strResultShow
            If IsTesting = False Then MsgBox("成功导入" & iSaveRows.ToString & "条，失败" & iFailSave.ToString & "条，已存在" & iExist.ToString & "条", MsgBoxStyle.OkOnly, "系统提示")
            ' The method returns 1 if at least one row was saved, even if others failed. It
            ' returns 0 if none were saved, and -1 if the loop itself throws, which is not logged.
            If iSaveRows > 0 Then
                Return 1
            Else
                Return 0
            End If
        Catch ex As Exception
            Return -1
        End Try
    End Function

End Class
