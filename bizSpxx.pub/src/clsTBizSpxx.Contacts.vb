' Adds contacts to the local VVINFO table from three sources: a user chosen in a grid and looked
' up by VV id, a user dataset passed in, or a row typed in by hand. It also bulk-loads contacts
' from CSV in four steps. First a header-only template is written. Then a CSV is read into a
' generic DataSet whose columns are its header fields. Next those column names are offered in
' seven combo boxes with guessed defaults. Finally each data row is inserted using the chosen
' columns. All methods share the sSpxxMod.sSpxx data access and the IsTesting flag, which
' suppresses message boxes and, for the file methods, skips the dialogs in favour of fixed or
' caller-supplied paths.
Imports libSpxx

Partial Public Class clsTBizSpxx


#Region " Spxx VV Table Import And Export"

    ''' <summary>
    ''' Returns 0 when nothing is selected or the company name already exists, 1 when the row is
    ''' inserted, and -1 on an insert failure or any exception. Only the first selected row is used.
    ''' </summary>
    Public Function bizFriendAddVVUser(ByVal dgvResultIn As DataGridView, ByVal strTableName As String) As Integer
        If dgvResultIn.SelectedRows.Count > 0 Then
            Dim dsVVUserInfo As New libUser.dsVVUserInfo
            Dim dsVVInfo As New dsVVInfo
            Dim r As dsVVInfo.VVINFORow
            ' The new row is never added to dsVVInfo.VVINFO; it is filled field by field and
            ' passed straight to InsertVVInfoByRow.
            r = dsVVInfo.VVINFO.NewVVINFORow


            Dim strVVId As String
            strVVId = ""
            Try
                Dim row As System.Windows.Forms.DataGridViewRow
                row = dgvResultIn.SelectedRows.Item(0)
                ' The VV id sits in column 0 for VVUSERS grids and column 1 for VVCOINFO grids.
                ' Any other table name leaves strVVId empty, so Decimal.Parse below throws and the
                ' method returns -1.
                If strTableName = "VVUSERS" Then
                    ' The cast throws if the cell is not a DataGridViewTextBoxCell; the Catch
                    ' turns that into -1.
                    strVVId = CType(row.Cells(0), DataGridViewTextBoxCell).Value
                ElseIf strTableName = "VVCOINFO" Then
                    strVVId = CType(row.Cells(1), DataGridViewTextBoxCell).Value
                End If

                r.VV_ID = Decimal.Parse(strVVId)


                ' Indexing VVUSERS(0) on the next line assumes the lookup found the user; an empty
                ' result raises an exception and yields -1.
                dsVVUserInfo = sUserMod.sVVUser.GetVVUserInfoByVVId(dsVVUserInfo, strVVId)

                r.VV_NAME = dsVVUserInfo.VVUSERS(0).VV_NAME

                If dsVVUserInfo.VVUSERINFO.Rows.Count > 0 Then
                    Dim ru As libUser.dsVVUserInfo.VVUSERINFORow
                    ru = dsVVUserInfo.VVUSERINFO(0)
                    ' Mail, mobile, phone and CONT are copied only when VV_PROTECT is present and
                    ' equal to 0. A null or non-zero value leaves those fields unset on the new
                    ' row.
                    If ru.IsVV_PROTECTNull = False Then
                        If ru.VV_PROTECT = 0 Then
                            r.VV_MAIL = dsVVUserInfo.VVUSERS(0).VV_MAIL
                            r.VV_MOBILE = dsVVUserInfo.VVUSERS(0).VV_MOBILE
                            r.VV_TEL = dsVVUserInfo.VVUSERS(0).VV_TEL
                            r.CONT = dsVVUserInfo.VVUSERS(0).CONT
                            If dsVVUserInfo.VVCOINFO.Rows.Count > 0 Then r.CO_NAME = dsVVUserInfo.VVCOINFO(0).CO_NAME
                        End If
                    End If
                End If

                ' These company fields are provisional: the block below rewrites CO_ADDR, CO_NAME
                ' and CO_WEB whenever a company row exists.
                If dsVVUserInfo.VVCOINFO.Rows.Count > 0 Then
                    With dsVVUserInfo.VVCOINFO(0)
                        r.CO_ADDR = .CO_ADDR
                        r.CO_NAME = .CO_NAME
                        r.CO_WEB = .CO_WEB
                    End With
                End If


                If Not IsNothing(dsVVUserInfo.VVUSERINFO) Then
                    If dsVVUserInfo.VVUSERINFO.Rows.Count > 0 Then
                    End If
                End If
                ' Refuses to insert when another VVINFO row already carries this company name,
                ' returning 0 before anything is written.
                If Not IsNothing(dsVVUserInfo.VVCOINFO) Then
                    If dsVVUserInfo.VVCOINFO.Rows.Count > 0 Then
                        If dsVVUserInfo.VVCOINFO(0).IsCO_NAMENull = False Then
                            If sSpxxMod.sSpxx.IsExistVVInfoByCoName(dsVVUserInfo.VVCOINFO(0).CO_NAME) = True Then
                                If IsTesting = False Then MsgBox("该公司名称已存在，请检查!", MsgBoxStyle.OkOnly, "lanvalor")
                                Return 0
                            End If
                        End If
                        r.IS_STORE = dsVVUserInfo.VVCOINFO(0).IS_STORE
                        r.IS_PRODUCER = dsVVUserInfo.VVCOINFO(0).IS_PRODUCER
                        r.IS_SUPPLIER = dsVVUserInfo.VVCOINFO(0).IS_SUPPLIER
                        ' The operator and creation time are set only inside this branch, so a
                        ' user without a company row is inserted without them.
                        r.CZY = CType(sUserMod.gVvUserInfo.VV_ID, String)
                        r.CRDATE = Now()
                        ' Company details are kept only if the company is flagged as store,
                        ' producer or supplier. For example, with all three flags 0, the CO_NAME
                        ' copied at the earlier block becomes "" here.
                        If dsVVUserInfo.VVCOINFO(0).IS_STORE = 1 Or dsVVUserInfo.VVCOINFO(0).IS_PRODUCER = 1 Or dsVVUserInfo.VVCOINFO(0).IS_SUPPLIER = 1 Then
                            r.CO_ADDR = dsVVUserInfo.VVCOINFO(0).CO_ADDR
                            r.CO_BANK = dsVVUserInfo.VVCOINFO(0).CO_BANK
                            r.CO_BANKACCOUNT = dsVVUserInfo.VVCOINFO(0).CO_BANKACCOUNT
                            r.CO_BUSI = dsVVUserInfo.VVCOINFO(0).CO_BUSI
                            r.CO_DUTY = dsVVUserInfo.VVCOINFO(0).CO_DUTY
                            r.CO_NAME = dsVVUserInfo.VVCOINFO(0).CO_NAME
                            r.CO_WEB = dsVVUserInfo.VVCOINFO(0).CO_WEB
                        Else
                            r.CO_ADDR = ""
                            r.CO_BANK = ""
                            r.CO_BANKACCOUNT = ""
                            r.CO_BUSI = ""
                            r.CO_DUTY = ""
                            r.CO_NAME = ""
                            r.CO_WEB = ""
                        End If
                    Else
                        r.CO_ADDR = ""
                        r.CO_BANK = ""
                        r.CO_BANKACCOUNT = ""
                        r.CO_BUSI = ""
                        r.CO_DUTY = ""
                        r.CO_NAME = ""
                        r.CO_WEB = ""
                    End If
                End If
                ' A positive count from InsertVVInfoByRow is treated as success.
                If sSpxxMod.sSpxx.InsertVVInfoByRow(r) > 0 Then
                    Return 1
                Else
                    If IsTesting = False Then MsgBox("很抱歉，未能成功更新", MsgBoxStyle.Information, "lanvalor")
                    Return -1
                End If
            Catch ex As Exception
                PCLASS_B001.pub.clsTTrace.TraceError(ex)
                If IsTesting = False Then MsgBox("出错了:" & ex.Message, MsgBoxStyle.OkOnly, "lanvalor")
                Return -1
            End Try
        End If
        Return 0
    End Function




    ''' <summary>
    ''' Reports through rltCommon.iReturn: 1 on insert, 0 when the VV id or company name already
    ''' exists or the insert fails, -1 on an exception. The passed dataset must already hold a
    ''' VVUSERS row whose VV_ID is read first.
    ''' </summary>
    Public Function bizFriendAddVVCoFromRemote(ByVal dsVVUserInfoIn As libUser.dsVVUserInfo) As clsTResult.rltCommon
        Dim rlt As New clsTResult.rltCommon
        Try
            Dim dsVVInfo As New dsVVInfo
            Dim r As dsVVInfo.VVINFORow
            r = dsVVInfo.VVINFO.NewVVINFORow


            Dim strVVId As String
            strVVId = dsVVUserInfoIn.VVUSERS(0).VV_ID.ToString
            ' A VV id already present locally stops the method before any lookup, with a message
            ' in strReturn.
            If sSpxxMod.sSpxx.IsExistVVInfoByVVId(strVVId) = True Then
                rlt.iReturn = 0
                rlt.strReturn = "该VV用户已经存在于本地,请添加其他用户."
                Return rlt
            End If
            r.VV_ID = Decimal.Parse(strVVId)


            ' Unlike the grid-based add, the operator and creation time are always set here.
            r.CZY = sUserMod.gVVUserID
            r.CRDATE = Now()
            ' The lookup refills the caller's own dataset by id, so the caller sees the refreshed
            ' data afterwards. Contact fields from VVUSERINFO are not copied in this path; only
            ' the name and company data are.
            dsVVUserInfoIn = sUserMod.sVVUser.GetVVUserInfoByVVId(dsVVUserInfoIn, strVVId)

            r.VV_NAME = dsVVUserInfoIn.VVUSERS(0).VV_NAME
            If Not IsNothing(dsVVUserInfoIn.VVUSERINFO) Then
                If dsVVUserInfoIn.VVUSERINFO.Rows.Count > 0 Then
                End If
            End If
            If Not IsNothing(dsVVUserInfoIn.VVCOINFO) Then
                If dsVVUserInfoIn.VVCOINFO.Rows.Count > 0 Then
                    If dsVVUserInfoIn.VVCOINFO(0).IsCO_NAMENull = False Then
                        If sSpxxMod.sSpxx.IsExistVVInfoByCoName(dsVVUserInfoIn.VVCOINFO(0).CO_NAME) = True Then
                            ' This message box is shown even when IsTesting is set.
                            MsgBox("该公司名称已存在，请检查!", MsgBoxStyle.OkOnly, "lanvalor")
                            rlt.iReturn = 0
                            Return rlt
                        End If
                    End If
                    ' The flags are copied as-is; the company details follow the same rule as the
                    ' grid-based add, kept only when at least one flag equals 1.
                    r.IS_STORE = dsVVUserInfoIn.VVCOINFO(0).IS_STORE
                    r.IS_PRODUCER = dsVVUserInfoIn.VVCOINFO(0).IS_PRODUCER
                    r.IS_SUPPLIER = dsVVUserInfoIn.VVCOINFO(0).IS_SUPPLIER
                    ' VVCOINFO必须是唯一的名称
                    If dsVVUserInfoIn.VVCOINFO(0).IS_STORE = 1 Or dsVVUserInfoIn.VVCOINFO(0).IS_PRODUCER = 1 Or dsVVUserInfoIn.VVCOINFO(0).IS_SUPPLIER = 1 Then
                        r.CO_ADDR = dsVVUserInfoIn.VVCOINFO(0).CO_ADDR
                        r.CO_BANK = dsVVUserInfoIn.VVCOINFO(0).CO_BANK
                        r.CO_BANKACCOUNT = dsVVUserInfoIn.VVCOINFO(0).CO_BANKACCOUNT
                        r.CO_BUSI = dsVVUserInfoIn.VVCOINFO(0).CO_BUSI
                        r.CO_DUTY = dsVVUserInfoIn.VVCOINFO(0).CO_DUTY
                        r.CO_NAME = dsVVUserInfoIn.VVCOINFO(0).CO_NAME
                        r.CO_WEB = dsVVUserInfoIn.VVCOINFO(0).CO_WEB
                    Else
                        r.CO_ADDR = ""
                        r.CO_BANK = ""
                        r.CO_BANKACCOUNT = ""
                        r.CO_BUSI = ""
                        r.CO_DUTY = ""
                        r.CO_NAME = ""
                        r.CO_WEB = ""
                    End If
                Else
                    r.CO_ADDR = ""
                    r.CO_BANK = ""
                    r.CO_BANKACCOUNT = ""
                    r.CO_BUSI = ""
                    r.CO_DUTY = ""
                    r.CO_NAME = ""
                    r.CO_WEB = ""
                End If
            End If
            ' A positive insert count means success; strReturn carries the text either way.
            If sSpxxMod.sSpxx.InsertVVInfoByRow(r) > 0 Then
                rlt.iReturn = 1
                rlt.strReturn = "更新成功"
                Return rlt
            Else
                rlt.iReturn = 0
                rlt.strReturn = "很抱歉，未能成功更新"
                MsgBox("很抱歉，未能成功更新", MsgBoxStyle.Information, "lanvalor")
                Return rlt
            End If
        Catch ex As Exception
            PCLASS_B001.pub.clsTTrace.TraceError(ex)
            MsgBox("出错了:" & ex.Message, MsgBoxStyle.OkOnly, "lanvalor")
            rlt.iReturn = -1
            rlt.strReturn = ex.Message
            Return rlt
        End Try
        Return rlt
    End Function


    ''' <summary>
    ''' Expects the new contact in row 0 of dsVVInfoIn and inserts the whole dataset. Returns 1 on
    ''' success, 0 on no row, duplicate or failed insert, and -1 on an exception.
    ''' </summary>
    Public Function bizFriendAddVVCoManual(ByVal dsVVInfoIn As dsVVInfo) As Integer
        Try
            If sSpxxMod.sSpxx.IsNotRowNull(dsVVInfoIn) Then
                Dim r As dsVVInfo.VVINFORow
                r = dsVVInfoIn.VVINFO(0)
                ' An empty company name skips the company-name check, so many contacts without a
                ' company can coexist.
                If Not String.IsNullOrEmpty(r.CO_NAME) Then
                    If sSpxxMod.sSpxx.IsExistVVInfoByCoName(r.CO_NAME) = True Then
                        If IsTesting = False Then MsgBox("该商家名称已存在，请检查", MsgBoxStyle.OkOnly, "lanvalor")
                        Return 0
                    End If
                End If
                ' The contact name must be unique in VVINFO regardless of company.
                If sSpxxMod.sSpxx.IsExistVVInfoByVVName(r.VV_NAME) = True Then
                    If IsTesting = False Then MsgBox("该联系人已存在，请检查", MsgBoxStyle.OkOnly, "lanvalor")
                    Return 0
                End If

                If sSpxxMod.sSpxx.InsertVVInfo(dsVVInfoIn) > 0 Then
                    Return 1
                Else
                    If IsTesting = False Then MsgBox("很抱歉，未能成功更新", MsgBoxStyle.Information, "lanvalor")
                    Return 0
                End If
            Else
                Return 0
            End If
        Catch ex As Exception
            PCLASS_B001.pub.clsTTrace.TraceError(ex)
            If IsTesting = False Then MsgBox("很抱歉，未能成功更新:" & ex.Message, MsgBoxStyle.Information, "lanvalor")
            Return -1
        End Try


    End Function

    ''' <summary>
    ''' Writes a CSV holding only the header line for users to fill in. Returns 0 on cancel, 1 when
    ''' written and -1 on a write error.
    ''' </summary>
    Public Function bizFriendExportContactMbForCsv() As Integer
        Dim dlg As New SaveFileDialog
        Dim strFilePath As String
        If IsTesting = False Then
            ' With OverwritePrompt off, an existing file is replaced by WriteAllLines without
            ' asking.
            dlg.OverwritePrompt = False
            dlg.FileName = "联系人"
            dlg.Filter = "CSV逗号分隔(*.csv)|*.csv"
            dlg.FilterIndex = 1
            dlg.RestoreDirectory = True
            If dlg.ShowDialog = Windows.Forms.DialogResult.Cancel Then
                Return 0
            End If
            If dlg.FileName = Nothing Then
                If IsTesting = False Then MsgBox("请指定要导出的CSV文件", MsgBoxStyle.OkOnly, "提示")
                Return 0
            End If
            strFilePath = dlg.FileName
        Else
            ' In testing the template always goes to a fixed file under the application path.
            strFilePath = AppInfo.strLocalAppPath & "\联系人模板.csv"
        End If

        Dim strFileHead As String
        Try
            ' Each header name contains one of the keywords that bizFriendImportContactShowFields
            ' matches, so a filled-in template maps itself automatically on import.
            strFileHead = "姓名,移动电话,固定电话,电子邮件,其它联系,商务地址,公司名称"

            System.IO.File.WriteAllLines(strFilePath, New String() {strFileHead})
            If IsTesting = False Then MsgBox("成功导出联系人信息模板文件:" & strFilePath, MsgBoxStyle.OkOnly, "提示")
            Return 1
        Catch ex As Exception
            PCLASS_B001.pub.clsTTrace.TraceError(ex)
            If IsTesting = False Then MsgBox("联系人信息模板导出失败", MsgBoxStyle.Information, "提示")
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' strFileName is an output in interactive mode, receiving the chosen path, and an input in
    ''' testing mode. dsDataIn is rebuilt so that table 0 has one text column per header field.
    ''' Returns 1 when rows were loaded, 0 on cancel or no data rows, and -1 on any read error.
    ''' </summary>
    Public Function bizFriendImportContactFromCsv(ByRef strFileName As String, ByRef dsDataIn As DataSet) As Integer
        Dim dlg As New OpenFileDialog
        Dim strPathFile As String
        If IsTesting = False Then

            Dim strCurrentPath As String
            ' The last folder used is kept in the global parameter strSelectPath, which is read
            ' here and saved again after a file is chosen.
            strCurrentPath = sSpxxMod.sCsb.GetGlobalParaMemo("strSelectPath", libSpxx.clsTCsb.EffectRange.Global)
            dlg.InitialDirectory = strCurrentPath
            dlg.Filter = "CSV逗号分隔(*.csv)|*.csv"
            dlg.FilterIndex = 2
            dlg.RestoreDirectory = True
            If dlg.ShowDialog = Windows.Forms.DialogResult.Cancel Then
                Return 0
            End If
            If dlg.FileName = Nothing Then
                If IsTesting = False Then MsgBox("请选择要导入的CSV文件", MsgBoxStyle.OkOnly, "提示")
                Return 0
            End If
            strPathFile = dlg.FileName
            strFileName = strPathFile
            Dim strSelectPath As String
            strSelectPath = IO.Path.GetDirectoryName(strPathFile)
            sSpxxMod.sCsb.InsertGlobalParaMemo("strSelectPath", strSelectPath, libSpxx.clsTCsb.EffectRange.Global)
        Else
            strPathFile = strFileName
        End If

        Try
            Dim coding As System.Text.Encoding
            ' The encoding is detected per file before reading, so the header and rows decode
            ' consistently.
            coding = sComm.DetectFileEncoding(strPathFile)
            Dim arrFileLines() As String = System.IO.File.ReadAllLines(strPathFile, coding)

            ' Every double quote is removed before splitting on commas, so a quoted value
            ' containing a comma becomes two fields.
            arrFileLines(0) = arrFileLines(0).Replace("""", "")
            Dim strTitles() As String = arrFileLines(0).Split(",")
            ' Clear removes rows from every table. Table 0's columns are then rebuilt from the
            ' header, reusing an existing table 0 whatever its name. Duplicate header names make
            ' Columns.Add throw, which returns -1.
            dsDataIn.Clear()
            If dsDataIn.Tables.Count = 0 Then
                dsDataIn.Tables.Add("VVINFO")
            End If
            dsDataIn.Tables(0).Columns.Clear()
            For Each strCol As String In strTitles
                Dim colNew As DataColumn = New DataColumn(strCol)
                dsDataIn.Tables(0).Columns.Add(colNew)
            Next

            If arrFileLines.Length > 1 Then
                Dim strFileCurLine As String
                Dim i As Int32
                For i = 1 To arrFileLines.Length - 1 Step 1
                    arrFileLines(i) = arrFileLines(i).Replace("""", "")
                    strFileCurLine = arrFileLines(i)
                    Dim arrCurColData() As String = strFileCurLine.Split(",")
                    ' A row is kept only if it has exactly as many fields as the header. For
                    ' example, with 7 headers, a line that splits into 8 values is only logged to
                    ' the console and dropped.
                    If arrCurColData.Length = dsDataIn.Tables(0).Columns.Count Then

                        dsDataIn.Tables(0).Rows.Add(arrCurColData)
                    Else

                        Console.WriteLine("字符长度不同,采样长度:" & arrCurColData.Length & ",期望为17")
                    End If
                Next
            End If

            If sSpxxMod.sSpxx.IsNotRowNull(dsDataIn) = True Then
                Return 1
            Else
                Return 0
            End If

        Catch ex As Exception
            PCLASS_B001.pub.clsTTrace.TraceError(ex)
            Return -1
        End Try
    End Function


    ''' <summary>
    ''' Every column name is appended to all seven combo boxes, without clearing them first, so a
    ''' second call lists each name twice.
    ''' </summary>
    Public Function bizFriendImportContactShowFields(ByVal dsDataIn As DataSet, ByVal cbxVVName As ComboBox, ByVal cbxVVQQ As ComboBox,
                                                 ByVal cbxVVEmail As ComboBox, ByVal cbxCOName As ComboBox, ByVal cbxVVTel As ComboBox,
                                                 ByVal cbxVVMobile As ComboBox, ByVal cbxCOAddr As ComboBox) As Integer
        Try
            If sSpxxMod.sSpxx.IsNotRowNull(dsDataIn) = True Then
                Dim iTotal As Int32 = dsDataIn.Tables(0).Columns.Count

                Dim strCol As String
                For i As Int32 = 0 To iTotal - 1
                    strCol = dsDataIn.Tables(0).Columns(i).ColumnName
                    cbxVVName.Items.Add(strCol)
                    cbxVVQQ.Items.Add(strCol)
                    cbxVVEmail.Items.Add(strCol)
                    cbxCOName.Items.Add(strCol)
                    cbxVVTel.Items.Add(strCol)
                    cbxVVMobile.Items.Add(strCol)
                    cbxCOAddr.Items.Add(strCol)

                    ' Defaults are chosen by keyword. A later column that matches overrides an
                    ' earlier choice, and one column may become the default for several boxes.
                    If strCol.Contains("姓") Then cbxVVName.Text = strCol
                    If strCol.Contains("其它") Then cbxVVQQ.Text = strCol
                    If strCol.Contains("邮") Then cbxVVEmail.Text = strCol
                    If strCol.Contains("名称") Then cbxCOName.Text = strCol
                    If strCol.Contains("固定") Then cbxVVTel.Text = strCol
                    If strCol.Contains("移动") Then cbxVVMobile.Text = strCol
                    If strCol.Contains("地址") Then cbxCOAddr.Text = strCol
                Next
                Return 1
            Else
                Return 0
            End If
        Catch ex As Exception
            PCLASS_B001.pub.clsTTrace.TraceError(ex)
            Return -1
        End Try
    End Function


    ''' <summary>
    ''' 导入联系记录到数据库
    ''' </summary>
    Public Function bizFriendImportContactIntoDb(ByVal dsDataIn As DataSet, ByVal tspIn As ToolStripProgressBar,
                                             ByVal txtResult As RichTextBox,
                                             ByVal cbxVVName As ComboBox, ByVal cbxVVQQ As ComboBox, ByVal cbxVVEmail As ComboBox,
                                             ByVal cbxCOName As ComboBox, ByVal cbxVVTel As ComboBox, ByVal cbxVVMobile As ComboBox,
                                             ByVal cbxCOAddr As ComboBox) As Integer

        ' Collects one line per failed row for txtResult.
        Dim strResult As String
        strResult = ""
        Dim drRow As DataRow
        Dim dsVVInfo As New dsVVInfo

        Dim drTemp() As DataRow
        Dim rLatestRow As dsVVInfo.VVINFORow

        tspIn.Value = 0
        Try
            Dim iExistNumber As Int32 = 0
            Dim iFailNumber As Int32 = 0
            Dim iSucessNumber As Int32 = 0
            ' 存储已存在的VV Person
            Dim DsVVInfoExists As New dsVVInfo
            ' All existing contacts are loaded once with an empty filter. Duplicates are checked
            ' only against this snapshot, so two rows with the same name in one file are both
            ' inserted.
            DsVVInfoExists = sSpxxMod.sSpxx.GetVVInfo(DsVVInfoExists, "")
            ' New ids start at the value from GetVVInfoNewVVID and are counted up locally per row.
            Dim intNewVVID As Int32 = sSpxxMod.sSpxx.GetVVInfoNewVVID

            For Each drRow In dsDataIn.Tables(0).Rows

                rLatestRow = dsVVInfo.VVINFO.NewVVINFORow

                ' The bar only shows activity, not progress: it climbs one step per row to 100,
                ' and on the next row it drops back to 0.
                If tspIn.Value >= 100 Then
                    tspIn.Value = 0
                Else
                    tspIn.Value += 1
                End If
                ' The tooltip shows how many rows have been processed so far, counting successes
                ' and failures but not rows skipped as existing.
                tspIn.ToolTipText = iSucessNumber + iFailNumber

                Try
                    ' With no name column chosen, every row is skipped without being counted. A
                    ' name column missing from the row raises an exception that the inner Catch
                    ' counts as a failure.
                    If cbxVVName.Text.Length = 0 OrElse IsNothing(drRow(cbxVVName.Text)) Then
                        Continue For
                    Else
                        rLatestRow.VV_NAME = drRow(cbxVVName.Text.Trim)
                    End If

                    ' 因为VV表未绑定手机号码,所以,这里是否已存在的判断,仅用名称,不用手机

                    drTemp = DsVVInfoExists.VVINFO.Select("VV_NAME='" & rLatestRow.VV_NAME.Replace("'", "''") & "'")
                    ' Existing contacts are matched by name only. The name is quoted for the
                    ' filter expression, with embedded apostrophes doubled: O'Neil is looked up as
                    ' 'O''Neil'.
                    If drTemp.Length > 0 Then  ' 已存在
                        iExistNumber += 1
                        Continue For
                    End If

                    ' 先设置VVID
                    rLatestRow.VV_ID = intNewVVID
                    ' The id is consumed before the insert, so a failed insert still leaves a gap
                    ' in the id sequence.
                    intNewVVID += 1  ' VVID自增长计数
                    If cbxVVQQ.Text.Length > 0 Then
                        rLatestRow.CONT = drRow(cbxVVQQ.Text).ToString.Trim()
                    End If
                    If cbxVVEmail.Text.Length > 0 Then
                        rLatestRow.VV_MAIL = drRow(cbxVVEmail.Text).ToString.Trim()
                    End If
                    ' CO_NAME is always set, "" when no column is mapped. Other unmapped fields
                    ' are left unset on the row.
                    If cbxCOName.Text.Length > 0 Then
                        rLatestRow.CO_NAME = drRow(cbxCOName.Text).ToString.Trim()
                    Else
                        rLatestRow.CO_NAME = ""
                    End If
                    If cbxVVTel.Text.Length > 0 Then
                        rLatestRow.VV_TEL = drRow(cbxVVTel.Text).ToString.Trim()
                    End If
                    If cbxVVMobile.Text.Length > 0 Then
                        rLatestRow.VV_MOBILE = drRow(cbxVVMobile.Text).ToString.Trim()
                    End If
                    If cbxCOAddr.Text.Length > 0 Then
                        rLatestRow.CO_ADDR = drRow(cbxCOAddr.Text).ToString.Trim()
                    End If
                    ' Rows are inserted one at a time; there is no rollback of earlier rows when a
                    ' later one fails.
                    If sSpxxMod.sSpxx.InsertVVInfoByRow(rLatestRow) > 0 Then
                        iSucessNumber += 1
                    Else
                        strResult = strResult & "失败:" & rLatestRow.VV_NAME & vbCrLf
                        iFailNumber += 1
                    End If
                Catch ex As Exception
                    PCLASS_B001.pub.clsTTrace.TraceError(ex)
                    strResult = strResult & "失败:" & ex.Message
                    iFailNumber += 1
                End Try
            Next
            ' The result box lists only failures; the counts appear in the summary message.
            txtResult.Clear()
            txtResult.Text = strResult
            If IsTesting = False Then MsgBox("成功导入" & iSucessNumber.ToString & "条，失败" & iFailNumber.ToString & "条，已存在" & iExistNumber.ToString & "条", MsgBoxStyle.OkOnly, "系统提示")
            ' Returns 1 if at least one row was inserted, even when others failed.
            If iSucessNumber > 0 Then
                Return 1
            Else
                Return 0
            End If
        Catch ex As Exception
            ' Only errors outside the per-row loop reach here, returning -1 without a message box.
            PCLASS_B001.pub.clsTTrace.TraceError(ex)
            Return -1
        End Try

    End Function


#End Region
End Class
