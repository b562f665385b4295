Imports System.IO
Imports System.Windows.Forms
Imports libSpxx
Imports libUser
Imports PCLASS_B001.pub
Imports PCLASS_C001.pub

Partial Public Class clsTBizSpxx
    '公共模块

#Region "Configuration"
    '得到本地保存信息的DataObject
    Private Function GetLocalDataObjectLocalSql(ByVal DataSql As clsTSql) As clsTSql
        ' Reads the encrypted connection string from configuration, decrypts it, resolves it
        ' through GetDbDns and connects the passed clsTSql with it. It returns that same object on
        ' success. Any exception is traced and gives Nothing, so callers must check for Nothing
        ' before using the result.
        Dim strDbConn As String
        Try
            strDbConn = sConfig.GetConfigValue("NConnectionString")
            ' This is stored before decryption, so newAppInfo.strDbConn holds the value exactly as
            ' read from configuration. That is the value bizHelpGetAppInfo later prints as
            ' strDbConn.
            newAppInfo.strDbConn = strDbConn
            strDbConn = sEncry.DecryptString(strDbConn)
            strDbConn = sUserMod.sVVUser.GetDbDns(strDbConn)
            DataSql.ConnToSQLServer(strDbConn)
            ' Only the text before the first semicolon is kept as the server. For "Data
            ' Source=srv;Initial Catalog=db" strDbServer becomes "Data Source=srv". A string
            ' without a semicolon leaves strDbServer unchanged.
            If strDbConn.Contains(";") Then
                Me.newAppInfo.strDbServer = strDbConn.Split(";"c)(0)
            End If
            Return DataSql
        Catch ex As Exception
            Call clsTTrace.TraceError(ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Follows the same steps as GetLocalDataObjectLocalSql, but the encrypted string comes from
    ''' sGCsb under the key "WSSMDB". An empty or Nothing definition returns Nothing before
    ''' newAppInfo or the clsTSql are touched.
    ''' </summary>
    Private Function GetLocalDataObjectRemoteSql(ByVal DataSql As clsTSql) As clsTSql
        Dim strDbConn As String
        Try
            strDbConn = sSpxxMod.sGCsb.GetDbConnectDefine("WSSMDB")
            If Not String.IsNullOrEmpty(strDbConn) Then
                newAppInfo.strDbConn = strDbConn
                strDbConn = sEncry.DecryptString(strDbConn)
                strDbConn = sUserMod.sVVUser.GetDbDns(strDbConn)
                DataSql.ConnToSQLServer(strDbConn)
                If strDbConn.Contains(";") Then
                    Me.newAppInfo.strDbServer = strDbConn.Split(";"c)(0)
                End If
                Return DataSql
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Call clsTTrace.TraceError(ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds the path of ydsale.mdb from the folder of the calling assembly. For
    ''' "C:\App\diska\x.dll" the folder is "C:\App\diska", its name matches "diska", so the parent
    ''' is used and the result is "C:\App\ydsale.mdb". An exception is traced and yields "".
    ''' </summary>
    Private Function GetLocalDataFileName() As String
        Try
            Dim strTmp As String = Reflection.Assembly.GetCallingAssembly().Location
            strTmp = IO.Path.GetDirectoryName(strTmp)
            '在diska或diskb文件夹中时, 数据库在上一级文件夹
            If IO.Path.GetFileName(strTmp) = "diska" Or IO.Path.GetFileName(strTmp) = "diskb" Then strTmp = IO.Path.GetDirectoryName(strTmp)
            Dim strDbFileName As String = strTmp & "\" & "ydsale.mdb"
            Return strDbFileName
        Catch ex As Exception
            Call clsTTrace.TraceError(ex)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Resets the database file's attributes to Normal, which clears a read-only flag, and then
    ''' initialises sCsb as an Mdb store. If the file is missing or the path is "", SetAttributes
    ''' throws, init is skipped and the uninitialised sCsb is still returned.
    ''' </summary>
    Private Function InitLocalCsbMdb() As clsTCsb
        Try
            Dim strLocalMdb As String
            strLocalMdb = Me.GetLocalDataFileName()
            File.SetAttributes(strLocalMdb, IO.FileAttributes.Normal)
            ' The return value is not stored here, so init below receives whatever sDataMe already
            ' holds.
            Me.bizGetLocalDataObject()
            Me.sSpxxMod.sCsb.init(EnumDbType.Mdb, sDataMe, Me.sUserMod.sVVUser)
        Catch ex As Exception
            Call clsTTrace.TraceError(ex)
        End Try
        ' The same sCsb instance is returned whether or not init succeeded, so the return value
        ' cannot tell a caller that initialisation failed.
        Return Me.sSpxxMod.sCsb
    End Function

    ''' <summary>
    ''' Replaces sDataMe with a fresh data object and initialises sCsb with the current DbType.
    ''' InitLocalCsbRemoteSql runs the identical steps.
    ''' </summary>
    Private Function InitLocalCsbLocalSql() As clsTCsb
        Try
            Me.sDataMe = Me.bizGetLocalDataObject()
            Me.sSpxxMod.sCsb.init(Me.DbType, Me.sDataMe, Me.sUserMod.sVVUser)
        Catch ex As Exception
            Call clsTTrace.TraceError(ex)
        End Try
        Return Me.sSpxxMod.sCsb
    End Function

    Private Function InitLocalCsbRemoteSql() As clsTCsb
        Try
            Me.sDataMe = Me.bizGetLocalDataObject()
            Me.sSpxxMod.sCsb.init(Me.DbType, Me.sDataMe, Me.sUserMod.sVVUser)
        Catch ex As Exception
            Call clsTTrace.TraceError(ex)
        End Try
        Return Me.sSpxxMod.sCsb
    End Function

    ''' <summary>
    ''' Mirrors IsDbReady onto the login form. When it is not ready, the help label shows the
    ''' failure text and both links are disabled. Otherwise the label is emptied and the links are
    ''' enabled. The return value equals IsDbReady.
    ''' </summary>
    Private Function CheckNetConnected(ByVal lblHelp As Label, ByVal lblReg As LinkLabel, ByVal lblGetPwd As LinkLabel) As Boolean
        If Not Me.IsDbReady Then
            lblHelp.Text = "连接网络服务失败,网络功能无法启用"
            lblReg.Enabled = False
            lblGetPwd.Enabled = False
            Return False
        Else
            lblHelp.Text = ""
            lblReg.Enabled = True
            lblGetPwd.Enabled = True
            Return True
        End If
    End Function
#End Region

#Region "Users"
    ''' <summary>
    ''' Registers a new user. It fills a VVUSERS row with a generated numeric password, inserts the
    ''' row, announces the new id and password by SMS, message box and optional email, and stores
    ''' the id as the local default. iReturn is -1 if building or inserting fails and 1 on full
    ''' success. It is 0 when the insert succeeded but the SMS step or the mail step threw.
    ''' </summary>
    Public Function bizUserRegByValues(ByVal strName As String, ByVal strMobile As String, ByVal strEmail As String, _
                                        ByVal strContact As String, ByVal strProductVersion As String) As clsTResult.rltUserReg
        Dim result As New clsTResult.rltUserReg
        Dim dsNewUser As New dsVVUser
        Dim dr As dsVVUser.VVUSERSRow
        Dim strPasswordNormal As String = ""
        ' The row is created outside the first Try so the second block can still read its name,
        ' mail, mobile and contact fields.
        dr = dsNewUser.VVUSERS.NewRow
        Try
            dr.CZ_ID = Me.sSpxxMod.sSpxx.GetCzID("REG")
            dr.VV_NAME = strName
            Dim iRandom As Integer
            Using rng As New Security.Cryptography.RNGCryptoServiceProvider
                Dim bytRandom(3) As Byte
                rng.GetBytes(bytRandom)
                ' Four random bytes become an unsigned value, and its remainder modulo 899999 is
                ' added to 100000. This keeps the password between 100000 and 999998, always six
                ' digits. For example, 1000000 mod 899999 is 100001, giving 200001.
                iRandom = 100000 + CInt(BitConverter.ToUInt32(bytRandom, 0) Mod 899999UI)
            End Using
            strPasswordNormal = CStr(iRandom)
            ' The row carries only the encrypted password. The plain text stays in
            ' strPasswordNormal for the SMS, the message box, the mail and the result text.
            dr.VV_PWD = Me.sSafe.EnCrypt(strPasswordNormal)
            dr.VV_MOBILE = strMobile
            dr.VV_MAIL = strEmail
            dr.ADDR1 = ""
            dr.ADDR2 = ""
            dr.ADDR3 = ""
            dr.ADDR4 = ""
            dr.ADDR5 = ""
            dr.CONT = strContact
            dr.ASK1 = ""
            dr.ANS1 = ""
            dr.ASK2 = ""
            dr.ANS2 = ""
            dr.ASK3 = ""
            dr.ANS3 = ""
            dr.STATE = 0
            dr.GRADE = 0
            dr.REMAIN = 100
            dr.GOLDS = 30

            dr.USERGROUP = "wpos"
            dr.WORKGROUP = "NewUser"
            ' The host object is used only to read the local IP for the log fields.
            Dim host As New PCLASS_C001.pub.clsTHost()
            dr.LogIp = host.LocalIp()
            dr.LogVer = Me.AppInfo.sAppNameType & strProductVersion
            host = Nothing
            dr.LogTime = Now.ToString
            dsNewUser.VVUSERS.Rows.Add(dr)
        Catch ex As Exception
            Call clsTTrace.TraceError(ex)
            result.strReturn = "帐户申请未成功."
            result.iReturn = -1
            Return result
        End Try

        Dim strMsg As String
        Dim ds As dsVVUser
        Dim strUsersRows As String
        Try
            ' This waiting text is always overwritten before returning: by the success text below
            ' or by the failure text in the outer Catch.
            result.strReturn = "正在进行帐户申请,该申请视网络等情况可能在5秒到2分钟之间,请耐心等待..."
            ' If InsertVVUser throws, control jumps to the outer Catch. No SMS or mail is sent and
            ' iReturn becomes -1.
            result.strVVID = Me.sUserMod.sVVUser.InsertVVUser(dr)
            Try
                strMsg = "祝贺您成功注册VV用户,您的VV号为:" & result.strVVID & ",登陆密码为:" & strPasswordNormal & ",中国示例网(sample-net.example)"
                ' IsTesting suppresses the SMS and the message box, but iReturn is still set to 1.
                If Not Me.IsTesting Then
                    Me.sUserMod.sVVUser.SendSms(strMsg, strMobile, result.strVVID, Me.sSafe.EnCrypt(strPasswordNormal))
                End If
                If Not Me.IsTesting Then MsgBox("注册成功！请牢记您的VV号为:" & result.strVVID & ",密码为:" & strPasswordNormal & vbCrLf & "密码已发送至手机.", MsgBoxStyle.OkOnly, "提示")
                result.iReturn = 1
            Catch ex1 As Exception
                Call clsTTrace.TraceError(ex1)
                result.iReturn = 0
            End Try

            '发送邮件
            Try
                ' An empty address skips the mail. A Nothing address throws here, is traced by the
                ' inner Catch, and lowers iReturn to 0 even though registration succeeded.
                If strEmail.Length > 0 Then
                    ds = New dsVVUser
                    ds = Me.sUserMod.sVVUser.GetUserProp(ds, result.strVVID)
                    strUsersRows = "注册信息:" & vbCrLf & "VV号:" & result.strVVID & vbCrLf & "用户名:" & dr.VV_NAME & vbCrLf _
                        & "用户密码" & strPasswordNormal & vbCrLf & "邮箱:" & dr.VV_MAIL & vbCrLf _
                        & "手机:" & dr.VV_MOBILE & vbCrLf & "联系:" & dr.CONT & vbCrLf
                    sMail.SendMail(dr.VV_MAIL, "示例网用户注册成功,您的VV号为" & result.strVVID & ",登陆密码为:" & strPasswordNormal, strUsersRows, "")
                End If
            Catch ex2 As Exception
                Call clsTTrace.TraceError(ex2)
                result.iReturn = 0
            End Try
            result.strReturn = "帐户已申请成功.VV号为" & result.strVVID & ",登陆密码为:" & strPasswordNormal
            result.bSubmitEnable = False
            ' Under LocalSql the new id is saved as the default company id. Every other database
            ' type saves it as the default user id.
            If Me.DbType = EnumDbType.LocalSql Then
                Me.sSpxxMod.sCsb.SetVVCoIdDefault(result.strVVID)
            Else
                Me.sSpxxMod.sCsb.SetVVUserIdDefault(result.strVVID)
            End If
        Catch ex As Exception
            Call clsTTrace.TraceError(ex)
            If Not Me.IsTesting Then MsgBox("很抱歉，帐户申请失败:" & ex.Message, MsgBoxStyle.Exclamation, "提示")
            result.strReturn = "帐户申请未成功."
            result.iReturn = -1
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Collects every validation error into one message and shows it once. It returns True only
    ''' when sVVUser exists and no check failed. The old password is verified by encrypting it and
    ''' passing it to CheckPassAndGetUserInfo together with gVvUserInfo and gVVUserID.
    ''' </summary>
    Private Function bizUserChangePasswordCheckForm(ByVal strOldPass As String, ByVal strNewPass As String, ByVal strConfirmPass As String) As Boolean
        Dim strError As String = ""
        Try
            If Not IsNothing(Me.sUserMod.sVVUser) Then
                If Me.sUserMod.sVVUser.CheckPassAndGetUserInfo(Me.sUserMod.gVvUserInfo, Me.sUserMod.gVVUserID, Me.sSafe.EnCrypt(strOldPass)) = False Then
                    strError = strError & "用户或旧密码不对" & vbCrLf
                End If
                ' The length test rejects any new password shorter than six characters. For
                ' example, "12345" fails and "123456" passes.
                If strNewPass.Length < 6 Then
                    strError = strError & "密码长度至少5位" & vbCrLf
                End If
                If strNewPass <> strConfirmPass Then
                    strError = strError & "确认密码不符" & vbCrLf
                End If
                ' The current user id is trimmed first, so an id shorter than three characters
                ' after trimming counts as invalid.
                If Trim(Me.sUserMod.gVVUserID).Length < 3 Then
                    strError = strError & "用户名不正确" & vbCrLf
                End If
                If strError.Length > 0 Then
                    If Not Me.IsTesting Then MsgBox(strError, MsgBoxStyle.Information, "系统提示")
                    Return False
                Else
                    Return True
                End If
            Else
                Return False
            End If

        Catch ex As Exception
            Call clsTTrace.TraceError(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns 1 after a successful change. It returns 0 when validation fails or PassChg reports
    ''' no updated rows, and -1 on an exception.
    ''' </summary>
    Public Function bizUserChangePassword(ByVal strOldPass As String, ByVal strNewPass As String, ByVal strConfirmPass As String) As Integer
        Dim strPass As String
        Dim strUserProp As String
        Try
            If Me.bizUserChangePasswordCheckForm(strOldPass, strNewPass, strConfirmPass) Then
                strPass = Me.sSafe.EnCrypt(strNewPass)
                If Me.sUserMod.sVVUser.PassChg(Me.sUserMod.gVVUserID, strPass) > 0 Then
                    ' After the update, the user is re-read with the new encrypted password. On
                    ' success the refreshed properties are encrypted and written to sCsb so the
                    ' locally cached user matches the database. If the re-read fails, the method
                    ' still reports success.
                    If Me.sUserMod.sVVUser.CheckPassAndGetUserInfo(Me.sUserMod.gVvUserInfo, Me.sUserMod.gVvUserInfo.VV_ID, strPass) Then
                        strUserProp = Me.sEncry.EncryptString(Me.sUserMod.sVVUser.GetUserPropStr(Me.sUserMod.gVvUserInfo))
                        Me.sSpxxMod.sCsb.SetNewVVUserInfo(Me.sUserMod.gVvUserInfo.VV_ID, strUserProp)
                    End If
                    If Not Me.IsTesting Then MsgBox("密码修改成功", MsgBoxStyle.OkOnly, "系统提示")
                    Return 1
                Else
                    If Not Me.IsTesting Then MsgBox("密码更新失败,请检查", MsgBoxStyle.Information, "系统提示")
                    Return 0
                End If
            Else
                Return 0
            End If
        Catch ex As Exception
            Call clsTTrace.TraceError(ex)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Prepares the user-profile form. It fills the date and age lists, the three privacy choices,
    ''' the city and business dictionaries, and the user's own rows. It returns 0 without touching
    ''' any control when the database is not ready. It returns -1 on an exception, without tracing
    ''' it.
    ''' </summary>
    Public Function bizUserShowUserInfo(ByVal cbxYear As ComboBox, ByVal cbxMonth As ComboBox, ByVal cbxDay As ComboBox, ByVal cbxOld As ComboBox, _
                                        ByVal cbxCountry As ComboBox, ByVal cbxProvince As ComboBox, ByVal cbxCity As ComboBox, _
                                        ByRef dsProtect As DataSet, ByRef dsCnCityIn As dsCnCity, ByRef dsDictBusiIn As dsDictBusi, _
                                        ByRef dsVVUserInfoIn As dsVVUserInfo) As Integer
        Dim j As Integer
        Dim drUserInfo As dsVVUserInfo.VVUSERINFORow
        Dim drCoInfo As dsVVUserInfo.VVCOINFORow
        If Not Me.IsDbReady Then
            Return 0
        End If
        Try
            '日期 月份 天数
            cbxYear.Items.Clear()
            ' The list holds 101 years, from the current year down to one hundred years earlier.
            For j = 0 To 100
                cbxYear.Items.Add(CStr(Today.Year - j))
            Next
            cbxMonth.Items.Clear()
            For j = 1 To 12
                cbxMonth.Items.Add(CStr(j))
            Next
            cbxDay.Items.Clear()
            ' The list always offers days 1 to 31, whatever month is chosen.
            For j = 1 To 31
                cbxDay.Items.Add(CStr(j))
            Next
            cbxOld.Items.Clear()
            For j = 0 To 120
                ' Ages are added as Integer values, while the other lists hold strings. Code
                ' comparing SelectedItem must use the matching type.
                cbxOld.Items.Add(j)
            Next
            '保密属性
            dsProtect.Clear()
            ' dsProtect must already contain a first table with two columns: a display text and a
            ' numeric value. Here 0 means fully shared, -1 fully private and 1 visible to
            ' contacts.
            dsProtect.Tables(0).Rows.Add(New Object() {"完全共享", 0})
            dsProtect.Tables(0).Rows.Add(New Object() {"完全保密", -1})
            dsProtect.Tables(0).Rows.Add(New Object() {"仅联系人可见", 1})
            '城市
            dsCnCityIn = Me.sSpxxMod.sSpxx.GetCnCity(dsCnCityIn)
            '取得业务分类
            dsDictBusiIn = Me.sSpxxMod.sSpxx.GetDictBusi(dsDictBusiIn)
            '用户信息取得
            dsVVUserInfoIn.VVUSERS.Clear()
            dsVVUserInfoIn.VVUSERINFO.Clear()
            dsVVUserInfoIn.VVCOINFO.Clear()
            Me.sUserMod.sVVUser.GetVVUserInfoByVVId(dsVVUserInfoIn, Me.sUserMod.gVvUserInfo.VV_ID)
            ' If the user has no detail row or company row yet, an empty row carrying only VV_ID
            ' is added. This guarantees the form has one row of each kind to edit.
            If dsVVUserInfoIn.VVUSERINFO.Count = 0 Then
                drUserInfo = dsVVUserInfoIn.VVUSERINFO.NewVVUSERINFORow
                drUserInfo.VV_ID = Me.sUserMod.gVvUserInfo.VV_ID
                dsVVUserInfoIn.VVUSERINFO.AddVVUSERINFORow(drUserInfo)
            End If
            If dsVVUserInfoIn.VVCOINFO.Count = 0 Then
                drCoInfo = dsVVUserInfoIn.VVCOINFO.NewVVCOINFORow
                drCoInfo.VV_ID = Me.sUserMod.gVvUserInfo.VV_ID
                dsVVUserInfoIn.VVCOINFO.AddVVCOINFORow(drCoInfo)
            End If
            Return 1
        Catch ex As Exception
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Builds a plain-text diagnostic report to append to log mails. It contains a 100-dash
    ''' separator, application and database details, system details and the ready drives.
    ''' </summary>
    Private Function bizHelpGetAppInfo() As String
        Dim strInfo As String = ""
        Dim drive As DriveInfo
        Dim drives() As DriveInfo
        '取系统信息
        strInfo = strInfo & vbCrLf & StrDup(100, "-"c) & vbCrLf
        strInfo = strInfo & "Application Infomation:" & vbCrLf & "AppNameChn:" & Me.AppInfo.strAppName & vbCrLf _
                    & "VerType:" & Me.AppInfo.strVerType & vbCrLf & "AppType:" & Me.AppInfo.sAppName _
                    & Me.AppInfo.sVerType & vbCrLf & "ProductVer:" & Me.AppInfo.strProductVer & vbCrLf _
                    & "strDbType:" & Me.AppInfo.strDbType & vbCrLf & "strDbServer:" & Me.AppInfo.strDbServer & vbCrLf _
                    & "strDbConn:" & Me.AppInfo.strDbConn & vbCrLf
        strInfo = strInfo & "System Information:" & vbCrLf _
                & "WindowsVer:" & Environment.OSVersion().ToString() & vbCrLf _
                & "MachineName:" & Environment.MachineName & vbCrLf _
                & "UserName:" & Environment.UserName & vbCrLf _
                & "ProcessorCount:" & Environment.ProcessorCount & vbCrLf _
                & "PhysicalMem(M):" & CInt(Environment.WorkingSet / 1024 / 1024) & vbCrLf _
                & "CurrentDirectory:" & Environment.CurrentDirectory & vbCrLf _
                & "Screen:" & Windows.Forms.SystemInformation.PrimaryMonitorSize.Width & "*" & Windows.Forms.SystemInformation.PrimaryMonitorSize.Height & vbCrLf

        '未就绪的驱动器(如没有光盘的光驱)读不出卷标和大小, 不列出
        drives = Array.FindAll(DriveInfo.GetDrives, Function(d) d.IsReady)
        strInfo = strInfo & "Disk Information:" & vbCrLf
        For Each drive In drives
            ' Drive sizes are converted from bytes to megabytes and rounded by CInt.
            strInfo = strInfo & "DISK:" & drive.Name & "(" & drive.VolumeLabel & ")" _
                     & "(Total/Free/Avail)(M):" & CInt(drive.TotalSize / 1024 / 1024) _
                     & "/" & CInt(drive.TotalFreeSpace / 1024 / 1024) & "/" _
                     & CInt(drive.AvailableFreeSpace / 1024 / 1024) & vbCrLf
        Next
        Return strInfo
    End Function

    ''' <summary>
    ''' Mails the trace log to the default recipient. It returns iReturn 0 when no recipient is
    ''' configured and 1 when sending succeeded. It returns -1 when the returned text reports a send
    ''' failure or an exception occurs, in which case strReturn holds the exception message.
    ''' </summary>
    Public Function bizHelpSendLogMail() As clsTResult.rltMailSend
        Dim strFileResult As String
        Dim rlt As New clsTResult.rltMailSend
        Dim sFileTmp As String = ""
        rlt.strReturn = ""
        Try
            sFileTmp = clsTTrace.mTraceFile & ".copy"
            ' Any earlier copy is deleted first because File.Copy without the overwrite flag
            ' throws when the target already exists.
            If File.Exists(sFileTmp) Then
                File.Delete(sFileTmp)
            End If
            If File.Exists(clsTTrace.mTraceFile) Then
                File.Copy(clsTTrace.mTraceFile, sFileTmp)
            End If
            If Me.AppInfo.sDefaultMailTo.Length > 0 Then
                strFileResult = "VV" & Me.sUserMod.gVVUserID & "用户发送的定位日志"
                strFileResult &= "(TraceLog)"
                ' The mail attaches the ".copy" snapshot rather than the trace file itself, and
                ' the report from bizHelpGetAppInfo is appended to the body.
                rlt.strReturn = Me.sMail.SendMail(Me.AppInfo.sDefaultMailTo, strFileResult, strFileResult & Me.bizHelpGetAppInfo(), New String() {sFileTmp})
                If rlt.strReturn.Contains("发送失败") Then
                    rlt.iReturn = -1
                Else
                    rlt.iReturn = 1
                End If
            Else
                rlt.iReturn = 0
            End If
        Catch ex As Exception
            Call clsTTrace.TraceError(ex)
            rlt.iReturn = -1
            rlt.strReturn = ex.Message
        End Try
        Return rlt
    End Function

    ''' <summary>
    ''' Sends every queued message to its first recipient only and counts the failures. It then
    ''' mails a summary, using the first message's subject and body, to the default recipient and
    ''' empties the queue. It returns the number of failures: 0 for a missing or empty list, and -1
    ''' if anything outside the per-message loop throws.
    ''' </summary>
    Public Function bizHelpSendMails() As Integer
        Dim iRet As Integer = 0
        Dim mailUnit As Net.Mail.MailMessage
        Dim rlt As New clsTResult.rltMailSend
        Dim strEmailFail As String = ""
        If IsNothing(Me.lstMailList) Then
            Return 0
        End If
        If Me.lstMailList.Count < 1 Then
            Return 0
        End If
        Try
            For Each mailUnit In Me.lstMailList
                rlt.strReturn = ""
                Try
                    ' A send counts as failed when the returned text contains the failure marker
                    ' or when the call throws. One failed message does not stop the loop.
                    rlt.strReturn = Me.sMail.SendMail(mailUnit.To.Item(0).Address, mailUnit.Subject, mailUnit.Body)
                    If rlt.strReturn.Contains("发送失败") Then
                        iRet += 1
                        strEmailFail &= mailUnit.To.Item(0).Address & vbCrLf
                    End If
                Catch ex As Exception
                    Call clsTTrace.TraceError(ex)
                    iRet += 1
                    ' In the exception path the whole recipient list is logged, while the
                    ' failure-text path logs only the first address.
                    strEmailFail &= mailUnit.To.ToString & vbCrLf
                End Try
            Next
            ' This is always true at this point, because empty lists returned earlier.
            If Me.lstMailList.Count > 0 Then
                If String.IsNullOrEmpty(strEmailFail) Then
                    Me.sMail.SendMail(Me.AppInfo.sDefaultMailTo, "所有的邮件发送成功:" & Me.lstMailList.Item(0).Subject, _
                                      "邮件内容:" & vbCrLf & Me.lstMailList.Item(0).Body & vbCrLf)
                Else
                    Me.sMail.SendMail(Me.AppInfo.sDefaultMailTo, "发送失败列表:" & Me.lstMailList.Item(0).Subject, _
                                      "邮件内容:" & vbCrLf & Me.lstMailList.Item(0).Body & vbCrLf & _
                                      "发送失败用户:" & vbCrLf & strEmailFail)
                End If
                ' The queue is cleared only after the summary mail is sent. If the summary throws,
                ' the messages stay queued and the method returns -1.
                Me.lstMailList.Clear()
            End If
        Catch ex As Exception
            Call clsTTrace.TraceError(ex)
            iRet = -1
        End Try

        Return iRet
    End Function
#End Region
End Class
