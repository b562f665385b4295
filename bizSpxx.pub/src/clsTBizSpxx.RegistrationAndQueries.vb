' Handles two kinds of business work on the shared clsTBizSpxx: buying and recording software
' registration codes with the user's VV coin balance, and building date-range and keyword filters
' for stock, sales, profit and purchase queries. A payment runs from bizSoftRegPayForZcm through a
' spend record and then bizSoftRegSetZcmInfo. That method builds the request and registration
' codes, inserts a SOFTREG row and stores both codes as global parameters, and
' bizSoftRegCheckRegByZcm then confirms the code. Shared state comes from sUserMod.gVvUserInfo
' (signed-in user and gold balance), AppInfo (app name and version type) and the IsDbReady,
' IsTesting and DbType flags. The query methods all build their dates through getSearchSql or
' getSearchJhdSql, which normalise each date with getSqlDateText and write the literal syntax for
' the current database type.
Imports PCLASS_B001.pub
Imports PCLASS_C001
Imports PCLASS_C001.pub
Imports libSpxx
Imports libUser
Imports libLog.pub
Imports System.Security.Cryptography
Partial Public Class clsTBizSpxx


#Region "软件注册相关"


    ''' <summary>
    ''' Returns 1 only when the card check passes, FillCard succeeds and the balance afterwards is
    ''' strictly larger than before. It returns 0 when the database is not ready, the fill fails or
    ''' the balance did not rise, and -1 for a wrong card or password or any exception.
    ''' </summary>
    Public Function bizSoftRegFillCardValue(ByVal strVVUserId As String, ByVal strCard As String, ByVal strPass As String) As Integer
        bizSoftRegFillCardValue = 0
        If IsDbReady = False Then Exit Function
        Dim rltReturn As New Boolean
        rltReturn = False
        Try
            Dim dsCardInfo1 As libUser.dsCardInfo
            Dim dsCardInfo1Row As libUser.dsCardInfo.CARDINFORow
            Dim dsIdByCardInfo As libUser.dsVVUserInfo
            Dim dValueLast, dPreGolds As Integer
            ' The password reaches CheckCardPass in encrypted form, not as typed.
            strPass = sSafe.EnCrypt(strPass)
            dsCardInfo1 = New libUser.dsCardInfo
            dsCardInfo1Row = dsCardInfo1.CARDINFO.NewCARDINFORow
            ' CheckCardPass fills dsCardInfo1Row, and that same row is later handed to FillCard
            ' and read for CardValue in the success message.
            rltReturn = sUserMod.sVVUser.CheckCardPass(dsCardInfo1Row, strCard, strPass)
            If rltReturn = True Then 'and their pass is right but you need to continue checking their value
                dsIdByCardInfo = New libUser.dsVVUserInfo
                ' For the signed-in user the cached balance is taken. Any other id is read from
                ' the database, which expects at least one VVUSERS row; an empty result throws and
                ' ends in the Catch with -1.
                If strVVUserId = CStr(sUserMod.gVvUserInfo.VV_ID) Then
                    dPreGolds = sUserMod.gVvUserInfo.GOLDS
                Else
                    dPreGolds = sUserMod.sVVUser.GetVVUserInfoByVVId(dsIdByCardInfo, strVVUserId).VVUSERS(0).GOLDS
                End If
                rltReturn = sUserMod.sVVUser.FillCard(dsCardInfo1Row, strVVUserId)
                If rltReturn = True Then 'get amount from vvuserid and then get the goldvalue of the vvuserid
                    If strVVUserId = CStr(sUserMod.gVvUserInfo.VV_ID) Then
                        ' Reloads gVvUserInfo with its stored id and password, so the cached GOLDS
                        ' reflects the fill both here and for later payments.
                        sUserMod.sVVUser.CheckPassAndGetUserInfo(sUserMod.gVvUserInfo, sUserMod.gVvUserInfo.VV_ID, sUserMod.gVvUserInfo.VV_PWD)
                        dValueLast = sUserMod.gVvUserInfo.GOLDS
                    Else
                        dValueLast = sUserMod.sVVUser.GetVVUserInfoByVVId(dsIdByCardInfo, strVVUserId).VVUSERS(0).GOLDS
                    End If
                    ' Success is judged only by comparing balances. For example, 50 before and 150
                    ' after gives 1, while 50 after gives 0 even though FillCard reported true.
                    If dValueLast > dPreGolds Then ' if filled value is bigger than before,that the operation is a success
                        If IsTesting = False Then MsgBox("冲值成功:已冲入" & CInt(dsCardInfo1Row.CardValue) & "VV币", MsgBoxStyle.Exclamation, "lanvalor")
                        bizSoftRegFillCardValue = 1
                    Else
                        bizSoftRegFillCardValue = 0
                    End If
                Else
                    bizSoftRegFillCardValue = 0
                End If

            Else
                If IsTesting = False Then MsgBox("卡号或密码不符", MsgBoxStyle.Exclamation, "lanvalor")
                bizSoftRegFillCardValue = -1
            End If
        Catch ex As Exception

            bizSoftRegFillCardValue = -1

        End Try
    End Function
    ''' <summary>
    ''' When a code is passed in but the database is not ready, it only tries to validate that code
    ''' and returns a fresh result with default fields. Otherwise it checks the balance, records the
    ''' spend, creates the codes and then validates them.
    ''' </summary>
    Public Function bizSoftRegPayForZcm(ByVal strSqm As String, ByVal strZcm As String, ByVal strPay As String, ByVal strEndDate As String, ByVal iMonth As Decimal) As clsTResult.rltSoftReg
        bizSoftRegPayForZcm = New clsTResult.rltSoftReg
        If strZcm.Length > 0 And IsDbReady = False Then
            bizSoftRegCheckRegByZcm(strSqm, strZcm)
            Exit Function
        End If

        Try
            Dim iGoldsNow As Integer
            iGoldsNow = sUserMod.gVvUserInfo.GOLDS
            ' strPay must parse as an integer; non-numeric text throws and gives iReturn -1. For
            ' example, GOLDS 100 and strPay "120" gives -20, so the payment is refused with
            ' iReturn 0 and nothing is charged.
            If iGoldsNow - CInt(strPay) < 0 Then
                If IsTesting = False Then MsgBox("余额不足,请充值后再支付", MsgBoxStyle.Information, "lanvalor")
                bizSoftRegPayForZcm.iReturn = 0
                Exit Function
            End If

            'add vvscsp and userchangeinfo
            If sUserMod.sVVUser.AddSpends_SoftReg(sUserMod.gVvUserInfo.VV_ID, CInt(strPay), AppInfo.sAppName & "_" & AppInfo.sVerType, CInt(iMonth)) > 0 Then
                ' Codes are created only after AddSpends_SoftReg reports a positive result, and
                ' the result of bizSoftRegSetZcmInfo replaces the object built above.
                bizSoftRegPayForZcm = bizSoftRegSetZcmInfo(strEndDate, iMonth)
                If bizSoftRegPayForZcm.iReturn > 0 Then
                    strZcm = bizSoftRegPayForZcm.strZCM
                    strSqm = bizSoftRegPayForZcm.strSQM
                    bizSoftRegCheckRegByZcm(strSqm, strZcm)
                    ' The cached balance is lowered locally instead of being reloaded, and only
                    ' when code creation succeeded. If creation fails after the spend was
                    ' recorded, the cache keeps the old value.
                    sUserMod.gVvUserInfo.GOLDS = sUserMod.gVvUserInfo.GOLDS - CInt(strPay)
                End If
            Else
                bizSoftRegPayForZcm.iReturn = 0
            End If

            Exit Function

        Catch ex As Exception
            TraceError(ex)
            bizSoftRegPayForZcm.iReturn = -1
        End Try
    End Function

    ''' <summary>
    ''' From the user's SOFTREG rows for this app and version type, it returns the SNCODE whose
    ''' decoded end date is latest and still after today. It returns "" when nothing qualifies, no
    ''' rows exist or an error occurs.
    ''' </summary>
    Public Function bizSoftRegGetDownloadZcm() As String
        Dim dsRegSerial As New dsSoftRegV2
        Try
            dsRegSerial = sUserMod.sVVUser.GetRegSerialNumberV2(AppInfo.sAppName, dsRegSerial, sUserMod.gVvUserInfo.VV_ID, AppInfo.sVerType)
            If Not IsNothing(dsRegSerial) Then
                If dsRegSerial.SOFTREG.Count > 0 Then
                    Dim dateCheck As Date
                    Dim strZcmReturn As String
                    Dim strPayMemo As String
                    Dim strSplb As String
                    Dim struZCM As New clsTVVReg.struZCM
                    Dim row As dsSoftRegV2.SOFTREGRow

                    ' Starting the comparison at today means that only codes ending after today
                    ' can win, and each winner raises the bar. For example, with end dates
                    ' yesterday, today+30 and today+10, the today+30 row is returned.
                    dateCheck = Today
                    strZcmReturn = ""
                    strSplb = ""
                    strPayMemo = ""
                    For Each row In dsRegSerial.SOFTREG.Rows
                        struZCM = sUserMod.sVVUser.GetRegZcmInfo(row.SNCODE)

                        ' A row counts only if the registration code inside it equals EnRegCodeV2
                        ' of GetSQMV2 for the app name carried in the code, and its version type
                        ' equals AppInfo.sVerType.
                        If struZCM.strSnCode = sUserMod.sVVUser.EnRegCodeV2(sUserMod.sVVUser.GetSQMV2(struZCM.strAppName)) And struZCM.strVerType = AppInfo.sVerType Then

                            If (Date.Parse(struZCM.strEndDate) > dateCheck) Then
                                dateCheck = Date.Parse(struZCM.strEndDate)
                                strZcmReturn = row.SNCODE
                                strPayMemo = row.PAYMEMO

                            End If
                        End If
                    Next
                    Return strZcmReturn
                Else
                    Return ""
                End If
            Else
                Return ""
            End If

        Catch ex As Exception
            TraceError(ex)
            Return ""
        End Try


    End Function

    ''' <summary>
    ''' Returns the code's end date as yyyy-MM-dd. An empty code, or a code whose end date cannot be
    ''' read or parsed, gives today's date instead.
    ''' </summary>
    Public Function bizSoftRegGetDateFromZcm(ByVal strZCM As String) As String

        If strZCM.Length > 0 Then
            Dim dateToEnd As Date
            Try
                dateToEnd = Date.Parse(sUserMod.sVVUser.GetRegZcmInfo(strZCM).strEndDate)
                Return dateToEnd.ToString("yyyy-MM-dd")
            Catch ex As Exception
                TraceError(ex)
                Return Today.ToString("yyyy-MM-dd")
            End Try
        Else
            Return Today.ToString("yyyy-MM-dd")
        End If
    End Function

    ''' <summary>
    ''' Multiplies months by the monthly price and by 100, then formats with "n" in the current
    ''' culture. For example, 1.5 months at 20 gives 3000, shown as "3,000.00" under an en-US
    ''' culture.
    ''' </summary>
    Private Function bizSoftRegGetPayValue(ByVal dAddMonth As Decimal, ByVal iPayPerMonth As Integer) As String
        Return (dAddMonth * iPayPerMonth * 100).ToString("n")
    End Function

    ''' <summary>
    ''' If the code validates, both the request code and the registration code are saved as global
    ''' parameters for all users under names derived from the app and version type. It returns 1 on
    ''' success and -1 otherwise.
    ''' </summary>
    Private Function bizSoftRegCheckRegByZcm(ByVal strSqm As String, ByVal strZcm As String) As Integer
        Dim strSQMName As String = sUserMod.sVVUser.getSQMName(AppInfo.sAppName, AppInfo.sVerType)
        Dim strZcmName As String = sUserMod.sVVUser.GetZCMName(AppInfo.sAppName, AppInfo.sVerType)
        If sUserMod.sVVUser.IsSoftRegByZcmV2(AppInfo.sAppName, AppInfo.sVerType, strZcm) = True Then 'register success
            sSpxxMod.sCsb.InsertGlobalParaMemo(strSQMName, strSqm, clsTCsb.EffectRange.所有用户)
            sSpxxMod.sCsb.InsertGlobalParaMemo(strZcmName, strZcm, clsTCsb.EffectRange.所有用户)
            If IsTesting = False Then MsgBox("祝贺您,您的注册码已生效", , "lanvalor")

            Return 1
        Else
            Return (-1)
        End If
    End Function
    ''' <summary>
    ''' Decrypts the request code and rebuilds a registration code in a different field order: app
    ''' name, end date, version type, then a registration code computed for AppInfo.sAppName. The
    ''' result is encrypted again, and any failure gives "".
    ''' </summary>
    Private Function bizSoftRegGetZcmV2(ByVal strSQM As String) As String
        Try
            Dim strAppName, strVerType As String
            Dim strRegCode, strEndDate, strZcmDecrypt, strZcmEncrypt As String
            Dim strZcm() As String
            strZcmDecrypt = sEncry.DecryptString(strSQM)
            ' Split on the two-character array breaks at CR and at LF separately, so each CRLF
            ' leaves an empty entry between fields. That is why the fields sit at indices 0, 2, 4
            ' and 6.
            strZcm = strZcmDecrypt.Split(vbCrLf.ToCharArray)
            strRegCode = strZcm(0).Trim
            strVerType = strZcm(2).Trim
            strAppName = strZcm(4).Trim
            strEndDate = strZcm(6).Trim


            strZcmEncrypt = strAppName & vbCrLf & strEndDate & vbCrLf & strVerType & vbCrLf & sUserMod.sVVUser.EnRegCodeV2(sUserMod.sVVUser.GetSQMV2(AppInfo.sAppName)).Trim
            Return sEncry.EncryptString(strZcmEncrypt)
        Catch ex As Exception
            TraceError(ex)
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Builds the request code, derives the registration code from it and records the purchase as a
    ''' SOFTREG row. Only when the insert succeeds are the pay state and both codes saved globally.
    ''' iReturn is 1 on success, 0 if the insert fails and -1 if no code could be made or an
    ''' exception occurs.
    ''' </summary>
    Private Function bizSoftRegSetZcmInfo(ByVal strEndDate As String, ByVal dMonth As Decimal) As clsTResult.rltSoftReg
        bizSoftRegSetZcmInfo = New clsTResult.rltSoftReg
        Try
            Dim dsSoftReg As New dsSoftRegV2
            Dim rowInsert As dsSoftRegV2.SOFTREGRow
            Dim strSQMName As String = sUserMod.sVVUser.getSQMName(AppInfo.sAppName, AppInfo.sVerType)
            Dim strZcmName As String = sUserMod.sVVUser.GetZCMName(AppInfo.sAppName, AppInfo.sVerType)
            ' The result of bizSoftRegGetSqmCode supplies strSQM, strEndDate and strPayMoney,
            ' which the rest of this method depends on.
            bizSoftRegSetZcmInfo = bizSoftRegGetSqmCode(strEndDate, dMonth)
            bizSoftRegSetZcmInfo.strZCM = bizSoftRegGetZcmV2(bizSoftRegSetZcmInfo.strSQM)
            If Not String.IsNullOrEmpty(bizSoftRegSetZcmInfo.strZCM) Then

                rowInsert = dsSoftReg.SOFTREG.NewSOFTREGRow
                rowInsert.REGCODE = sUserMod.sVVUser.GetSQMV2(AppInfo.sAppName)
                rowInsert.SNCODE = bizSoftRegSetZcmInfo.strZCM
                rowInsert.REGDATE = Now
                rowInsert.USERVVID = sUserMod.gVvUserInfo.VV_ID
                rowInsert.PAYMEMO = "使用VVB进行自助支付"
                rowInsert.PAYTYPE = "VVB"
                rowInsert.PAYDATE = Now
                rowInsert.VERTYPE = AppInfo.sVerType
                ' The row starts at the result's strEndDate, and ENDDATE adds REGMONTH months to
                ' it, so a renewal continues from that date.
                rowInsert.STARTDATE = Date.Parse(bizSoftRegSetZcmInfo.strEndDate)
                ' strPayMoney is stored divided by 100; for example, "3000" is stored as 30.
                rowInsert.PAYMONEY = Decimal.Parse(bizSoftRegSetZcmInfo.strPayMoney) / 100
                rowInsert.REGMONTH = dMonth
                rowInsert.REGYEAR = 0
                rowInsert.ENDDATE = rowInsert.STARTDATE.AddMonths(rowInsert.REGMONTH)
                If sUserMod.sVVUser.InsertSoftRegV2(rowInsert) > 0 Then
                    ' The "_SNPAYSTATE" flag and both codes are written for all users only after
                    ' the row insert reports success.
                    sSpxxMod.sCsb.InsertGlobalParaMemo(AppInfo.sAppName & "_" & AppInfo.sVerType & "_SNPAYSTATE", "1", clsTCsb.EffectRange.所有用户)
                    sSpxxMod.sCsb.InsertGlobalParaMemo(strSQMName, bizSoftRegSetZcmInfo.strSQM, clsTCsb.EffectRange.所有用户)
                    sSpxxMod.sCsb.InsertGlobalParaMemo(strZcmName, bizSoftRegSetZcmInfo.strZCM, clsTCsb.EffectRange.所有用户)
                    bizSoftRegSetZcmInfo.iReturn = 1
                Else
                    bizSoftRegSetZcmInfo.iReturn = 0
                End If
            Else
                bizSoftRegSetZcmInfo.iReturn = -1
            End If

        Catch ex As Exception
            TraceError(ex)
            If IsTesting = False Then MsgBox("保存失败" & ex.Message)
            bizSoftRegSetZcmInfo.iReturn = -1
            bizSoftRegSetZcmInfo.strReturn = "保存失败" & ex.Message

        End Try

    End Function



#End Region

#Region "数据提取，显示，EXCEL导出相关"
    ''' <summary>
    ''' Merges the query into the caller's dataset instead of replacing it, so rows already there
    ''' remain. Returns 1 when rows exist, 0 when there are none and -1 on error.
    ''' </summary>
    Public Function bizGetTjKcxxDay(ByVal strStartDate As String, ByVal strEndDate As String, ByRef dsKcxxIn As dsKcxx) As Integer

        Try
            dsKcxxIn.Merge(sSpxxMod.sSpxx.GetQryKcxxAndSpxx(dsKcxxIn, getSearchSql(strStartDate, strEndDate)))
            If sSpxxMod.sSpxx.IsNotRowNull(dsKcxxIn) Then
                Return 1
            Else
                Return 0
            End If

        Catch ex As Exception
            TraceError(ex)
            Return -1
        End Try

    End Function
    ''' <summary>
    ''' Binds a freshly built dataset and returns the BindingSource count, or -1 if the query fails.
    ''' </summary>
    Public Function bizGetTjXslrDay(ByVal strStartDate As String, ByVal strEndDate As String, ByVal dsBindingSource As BindingSource) As Integer

        Try
            Dim dsKcxx As libSpxx.dsKcxx = New dsKcxx
            dsKcxx.Merge(sSpxxMod.sSpxx.GetQryKcxxAndSpxx(dsKcxx, getSearchSql(strStartDate, strEndDate)))
            dsBindingSource.DataSource = dsKcxx
            Return dsBindingSource.Count

        Catch ex As Exception
            TraceError(ex)
            Return -1
        End Try

    End Function
    ''' <summary>
    ''' Replaces rltIn with the profit result and returns 1 when dCgJhDCount is positive, otherwise
    ''' 0. An exception gives -1 without being traced.
    ''' </summary>
    Public Function bizGetTjXslrDetail(ByRef rltIn As libSpxx.clsTSpxx.rltLrfx, ByVal strStartDate As String, ByVal strEndDate As String) As Integer

        Try

            rltIn = sSpxxMod.sSpxx.getLrfxResult(strStartDate, strEndDate)
            If rltIn.dCgJhDCount > 0 Then
                Return 1
            Else
                Return 0
            End If

        Catch ex As Exception

            Return -1
        End Try

    End Function
    ''' <summary>
    ''' Binds the sales rows for the range and returns how many the BindingSource exposes.
    ''' </summary>
    Public Function bizGetTjXsxxDay(ByVal strStartDate As String, ByVal strEndDate As String, ByVal dsBindingSource As BindingSource) As Integer


        Try
            Dim dsSpxs As New libSpxx.dsSpxs
            dsSpxs.Merge(sSpxxMod.sSpxx.GetSpxs(dsSpxs, getSearchSql(strStartDate, strEndDate)))
            dsBindingSource.DataSource = dsSpxs

            Return dsBindingSource.Count

        Catch ex As Exception
            TraceError(ex)
            Return -1
        End Try


    End Function

    ''' <summary>
    ''' Runs the same query and binding as bizGetTjXsxxDay, so both return the same rows and count.
    ''' </summary>
    Public Function bizGetTjXsxxTop(ByVal strStartDate As String, ByVal strEndDate As String, ByVal dsBindingSource As BindingSource) As Integer


        Try
            Dim dsSpxs As New libSpxx.dsSpxs
            dsSpxs.Merge(sSpxxMod.sSpxx.GetSpxs(dsSpxs, getSearchSql(strStartDate, strEndDate)))
            dsBindingSource.DataSource = dsSpxs

            Return dsBindingSource.Count

        Catch ex As Exception
            TraceError(ex)
            Return -1
        End Try

    End Function
    ''' <summary>
    ''' Sets both pickers from the chosen preset. An unknown item leaves them unchanged.
    ''' </summary>
    Public Sub bizEvtDateKindChanged(ByVal cbxKind As ComboBox, ByVal dtpStart As DateTimePicker, ByVal dtpEnd As DateTimePicker)
        Select Case cbxKind.SelectedItem
            Case "当天"
                dtpStart.Value = Today
                dtpEnd.Value = Today
            Case "昨天"
                dtpStart.Value = Date.Today.AddDays(-1)
                dtpEnd.Value = Date.Today.AddDays(-1)
            Case "当月"

                ' Going back Day-1 days lands on the 1st; for example, on day 17 it moves back 16
                ' days.
                dtpStart.Value = Date.Today.AddDays((Date.Today.Day * -1) + 1)
                dtpEnd.Value = Today
            Case "上月"
                ' Takes the 1st of this month back one month. The end date moves back Day days,
                ' which lands on the last day of the previous month; for example, on day 17 it
                ' moves back 17 days.
                dtpStart.Value = Date.Today.AddDays((Date.Today.Day * -1) + 1).AddMonths(-1)
                dtpEnd.Value = Date.Today.AddDays(Date.Today.Day * -1)

            Case "当年"
                ' DayOfYear works the same way as Day above: moving back DayOfYear-1 days gives
                ' January 1, and moving back DayOfYear days gives December 31 of the previous
                ' year.
                dtpStart.Value = Date.Today.AddDays((Date.Today.DayOfYear * -1) + 1)
                dtpEnd.Value = Today
            Case "上年"
                dtpStart.Value = Date.Today.AddDays((Date.Today.DayOfYear * -1) + 1).AddYears(-1)
                dtpEnd.Value = Date.Today.AddDays(Date.Today.DayOfYear * -1)
            Case "所有"
                ' 1900-01-01 serves as the lower bound that takes in all records.
                dtpStart.Value = Date.Parse("1900-01-01")
                dtpEnd.Value = Today
            Case Else
        End Select
    End Sub

    ''' <summary>
    ''' Replaces dsSpcgIn with the query result and, if it has rows, appends a totals row with a
    ''' barcode count, average prices and summed quantity and amount. For example, 3 data rows
    ''' return 4. Tables(0) must be the 商品采购 table for the count to include that row.
    ''' </summary>
    Public Function bizGetCxSpcgDay(ByRef dsSpcgIn As DataSet, ByVal strStartDate As String, ByVal strEndDate As String, ByVal strSplb As String, ByVal strSearch As String) As Integer
        Dim rowAdded As DataRow

        dsSpcgIn.Clear()
        ' getSearchSql runs outside the Try, so an unparseable date reaches the caller as an
        ' exception.
        dsSpcgIn = sSpxxMod.sSpxx.GetQrySpcg(dsSpcgIn, getSearchSql(strStartDate, strEndDate, strSplb, strSearch))
        If sSpxxMod.sSpxx.IsNotRowNull(dsSpcgIn) Then
            Try
                'add total row
                rowAdded = dsSpcgIn.Tables("商品采购").NewRow
                rowAdded("商品名称") = ""
                rowAdded("操作ID") = "合计："
                rowAdded("操作员") = ""
                rowAdded("商品条码") = dsSpcgIn.Tables("商品采购").Compute("count(商品条码)", "")
                rowAdded("参考进价") = dsSpcgIn.Tables("商品采购").Compute("avg(参考进价)", "")
                rowAdded("数量") = dsSpcgIn.Tables("商品采购").Compute("sum(数量)", "")
                rowAdded("上次进价") = dsSpcgIn.Tables("商品采购").Compute("avg(上次进价)", "")
                rowAdded("进货金额") = dsSpcgIn.Tables("商品采购").Compute("sum(进货金额)", "")
                dsSpcgIn.Tables("商品采购").Rows.Add(rowAdded)
                Return dsSpcgIn.Tables(0).Rows.Count
            Catch ex As Exception
                TraceError(ex)
                If IsTesting = False Then MsgBox("出错了,错误码:20001:" & ex.Message)
                Return -1
            End Try
        End If
        Return 0
    End Function
    ''' <summary>
    ''' Returns the summary row count or 0. Query or date errors are not caught here.
    ''' </summary>
    Public Function bizGetCxSpcgDayTj(ByRef dsSpcgTj As DataSet, ByVal strStartDate As String, ByVal strEndDate As String, ByVal strSplb As String, ByVal strSearch As String) As Integer

        dsSpcgTj.Clear()
        dsSpcgTj = sSpxxMod.sSpxx.GetQryTjSpcg(dsSpcgTj, getSearchSql(strStartDate, strEndDate, strSplb, strSearch))
        If sSpxxMod.sSpxx.IsNotRowNull(dsSpcgTj) Then Return dsSpcgTj.Tables(0).Rows.Count Else Return 0
    End Function
    ''' <summary>
    ''' This overload keeps the leading " and" in its output, so callers append it to an existing
    ''' condition. The four-argument overload strips it.
    ''' </summary>
    Private Function getSearchSql(ByVal strStartDate As String, ByVal strEndDate As String) As String
        getSearchSql = ""
        ' An end date without a time is widened to 23:59:59 so that the whole end day is included.
        ' For example, "yyyy-MM-dd" becomes "yyyy-MM-dd 23:59:59".
        If strEndDate.Contains(":") = False Then
            strEndDate = (strEndDate + " " + "23:59:59")
        End If
        strStartDate = getSqlDateText(strStartDate)
        strEndDate = getSqlDateText(strEndDate)
        ' OleDB takes # date delimiters, while SQL Server and MySQL take quoted strings. Any other
        ' DbType leaves the filter empty.
        If DbType = EnumDbType.OleDB Then
            getSearchSql = " and (a.操作时间 between #" & strStartDate & "# and #" & strEndDate & "#) "
        ElseIf DbType = EnumDbType.SqlServer Then
            getSearchSql = " and (a.操作时间 between '" & strStartDate & "' and '" & strEndDate & "') "
        ElseIf DbType = EnumDbType.MySql Then
            getSearchSql = " and (a.操作时间 between '" & strStartDate & "' and '" & strEndDate & "') "
        End If
    End Function
    ''' <summary>
    ''' Builds the full purchase filter: date range, an optional category and an optional search
    ''' term matched by barcode, operation id or name.
    ''' </summary>
    Private Function getSearchSql(ByVal strStartDate As String, ByVal strEndDate As String, ByVal strSplb As String, ByVal strSearch As String) As String
        getSearchSql = ""
        If strEndDate.Contains(":") = False Then
            strEndDate = (strEndDate + " " + "23:59:59")
        End If
        strStartDate = getSqlDateText(strStartDate)
        strEndDate = getSqlDateText(strEndDate)
        If DbType = EnumDbType.OleDB Then
            getSearchSql = " and (a.操作时间 between #" & strStartDate & "# and #" & strEndDate & "#)"
        ElseIf DbType = EnumDbType.SqlServer Then
            getSearchSql = " and (a.操作时间 between '" & strStartDate & "' and '" & strEndDate & "')"
        ElseIf DbType = EnumDbType.MySql Then
            getSearchSql = " and (a.操作时间 between '" & strStartDate & "' and '" & strEndDate & "')"
        End If
        ' Single quotes in the value are doubled so that it stays inside the SQL literal.
        If strSplb.Length > 0 Then getSearchSql += " and (b.所属类别 = '" & strSplb.Replace("'", "''") & "')"
        If strSearch.Length > 0 Then
            Dim strSearchSafe As String = strSearch.Replace("'", "''")
            getSearchSql += " and ((b.商品条码 ='" & strSearchSafe & "')"
            getSearchSql += " or (a.操作ID like '%" & strSearchSafe & "%')"
            getSearchSql += " or (b.商品名称 like '%" & strSearchSafe & "%')"
            ' Also matches names equal to EncryptString of the raw search text, not only the plain
            ' text.
            getSearchSql += " or (b.商品名称 = '" & sEncry.EncryptString(strSearch) & "'))"
        End If
        ' Substring(4) removes the leading " and" (space plus three letters), leaving the first
        ' condition with its leading space.
        If getSearchSql.Trim.Length > 0 Then getSearchSql = getSearchSql.Substring(4)

    End Function

    ''' <summary>
    ''' Uses unprefixed columns and clauses that start with "and " without a leading space, so
    ''' Substring(4) removes exactly "and ".
    ''' </summary>
    Private Function getSearchJhdSql(ByVal strStartDate As String, ByVal strEndDate As String, ByVal strSearch As String) As String
        getSearchJhdSql = ""
        If strEndDate.Contains(":") = False Then
            strEndDate = (strEndDate + " " + "23:59:59")
        End If
        strStartDate = getSqlDateText(strStartDate)
        strEndDate = getSqlDateText(strEndDate)
        If DbType = EnumDbType.OleDB Then
            getSearchJhdSql += "and (操作时间 between #" & strStartDate & "# and #" & strEndDate & "#) "
        ElseIf DbType = EnumDbType.SqlServer Then
            getSearchJhdSql += "and (操作时间 between '" & strStartDate & "' and '" & strEndDate & "') "
        ElseIf DbType = EnumDbType.MySql Then
            getSearchJhdSql += "and (操作时间 between '" & strStartDate & "' and '" & strEndDate & "') "
        End If
        If strSearch.Length > 0 Then getSearchJhdSql += "and (原始单据号 like '%" & strSearch.Replace("'", "''") & "%')"
        If getSearchJhdSql.Trim.Length > 0 Then getSearchJhdSql = getSearchJhdSql.Substring(4)
    End Function

    ''' <summary>
    ''' Parses the date in the current culture and writes it as invariant 24-hour text. Unparseable
    ''' input throws FormatException, which reaches the filter builders' callers.
    ''' </summary>
    Private Function getSqlDateText(ByVal strDate As String) As String
        Return Date.Parse(strDate).ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)
    End Function

#End Region

End Class
