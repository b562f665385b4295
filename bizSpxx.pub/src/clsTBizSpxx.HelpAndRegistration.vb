' Sends help-desk mail and SMS for the logged-in user and checks software registration, all
' through the shared sUserMod, sMail, sSpxxMod and AppInfo members of the partial class. The mail
' and SMS helpers wrap each remote call in Try and trace any exception. Most of them fold the
' outcome into a result object whose iReturn is judged by searching the reply text for "出错" or
' "发送失败". bizHelpUserQuestion saves a document row and then calls bizHelpSendSupportMail, which
' attaches a copy of the current trace file. The registration checks read per-computer parameters
' through sSpxxMod.sCsb and may write a trial value back. bizSoftRegGetSqmCode works out a new end
' date and price from AppInfo.sAppName and sVerType.
Option Strict Off
Option Explicit On

Imports libUser.clsTVVUser
Imports libSpxx
Imports libGSpxx
Imports System.Text
Partial Public Class clsTBizSpxx

    ''' <summary>
    ''' Returns the number of messages whose reply contains "出错" or whose send throws, 0 when there
    ''' is nothing to send, and -1 when the summary mail throws.
    ''' </summary>
    Public Function bizHelpSendSmss() As Integer
        ' Both guards return before any message or summary mail is sent, so an empty or missing
        ' list produces no mail at all.
        If IsNothing(lstMobileList) Then Return 0
        If lstMobileList.Count < 1 Then Return 0

        Dim iReturn As Integer = 0
        Dim sCommon As New clsTResult.rltCommon
        Dim strFailMobiles As String = ""

        Try
            ' Every message is sent with the logged-in user's VV_ID and VV_PWD, whatever number it
            ' targets. Each failing mobile is appended with a line break, so the summary mail
            ' lists one number per line.
            For Each onsms As PCLASS_B001.pub.SmsMessage In lstMobileList
                sCommon.strReturn = ""
                ' A send that throws is counted and listed like a failed one, and the loop moves on.
                Try
                    sCommon.strReturn = sUserMod.sVVUser.SendSms(onsms.Content, onsms.Mobile, sUserMod.gVvUserInfo.VV_ID, sUserMod.gVvUserInfo.VV_PWD)

                    ' Success is judged only from the reply text: any reply lacking "出错" counts as
                    ' delivered. For example, three messages with one "出错" reply return 1.
                    If sCommon.strReturn.Contains("出错") Then
                        iReturn = iReturn + 1
                        strFailMobiles &= onsms.Mobile & vbCrLf
                    End If
                Catch ex As Exception
                    PCLASS_B001.pub.clsTTrace.TraceError(ex)
                    iReturn = iReturn + 1
                    strFailMobiles &= onsms.Mobile & vbCrLf
                End Try
            Next

            If lstMobileList.Count > 0 Then
                Dim strEmailTo As String
                ' The summary goes to the user's own address when one is set, otherwise to
                ' AppInfo.sDefaultMailTo. Its subject and body take the content of the first
                ' message only.
                If Not String.IsNullOrEmpty(sUserMod.gVvUserInfo.VV_MAIL) Then
                    strEmailTo = sUserMod.gVvUserInfo.VV_MAIL
                Else
                    strEmailTo = AppInfo.sDefaultMailTo
                End If


                If String.IsNullOrEmpty(strFailMobiles) Then
                    sMail.SendMail(strEmailTo, "所有的短信发送成功:" & lstMobileList.Item(0).Content, "短信内容:" & vbCrLf & lstMobileList.Item(0).Content & vbCrLf, New String() {})
                Else
                    sMail.SendMail(strEmailTo, "发送短信失败列表:" & lstMobileList.Item(0).Content, "短信内容:" & vbCrLf & lstMobileList.Item(0).Content & vbCrLf & "发送短信失败号码:" & vbCrLf & strFailMobiles, New String() {})
                End If

                ' The list is cleared only after the summary mail returns. If SendMail throws,
                ' control jumps to the outer Catch, the messages stay queued for the next call and
                ' the failure count is replaced by -1.
                lstMobileList.Clear()
            End If

        Catch ex As Exception
            PCLASS_B001.pub.clsTTrace.TraceError(ex)
            iReturn = -1
        End Try

        Return iReturn
    End Function

    ''' <summary>
    ''' Mails recent log files from the trace folder to AppInfo.sDefaultMailTo. iReturn is 1 when
    ''' sent, -1 when the reply contains "发送失败" or anything throws, and 0 when no default recipient
    ''' is configured.
    ''' </summary>
    Public Function bizHelpSendHisLogMail(ByVal iDays As Integer, ByVal bTraceLog As Boolean, ByVal bErrorLog As Boolean) As clsTResult.rltMailSend
        'bErrorLog ErrorLog, bTraceLog = TraceLog
        Dim sFileName As String = ""
        Dim sRlt As New clsTResult.rltMailSend

        Dim arrFile() As String
        Dim lstLogFiles As New List(Of String)
        Dim traceDir As String
        Dim dtChoose As DateTime
        Dim strTitle As String
        Try
            traceDir = System.IO.Path.GetDirectoryName(PCLASS_B001.pub.clsTTrace.mTraceFile)
            ' Only the folder holding the current trace file is scanned, and only its top level.
            arrFile = IO.Directory.GetFiles(traceDir)

            For Each sFileName In arrFile
                dtChoose = IO.File.GetCreationTime(sFileName)
                'sFileName.Length> PCLASS_B001.pub.clsTTrace.mTraceFile.Length This can solve ErrorLog_20110911.txt and ErrorLog_20110911.txt.bak
                If dtChoose > Today.AddDays(-1 * iDays) And IO.File.GetCreationTime(sFileName) < IO.File.GetCreationTime(PCLASS_B001.pub.clsTTrace.mTraceFile) And sFileName.Length = PCLASS_B001.pub.clsTTrace.mTraceFile.Length Then
                    ' Error logs are attached whole whenever requested. Trace logs are attached
                    ' only when their text contains "Error", and a trace log that can't be read is
                    ' skipped without tracing.
                    If bErrorLog And sFileName.Contains("ErrorLog") Then
                        lstLogFiles.Add(sFileName)
                    End If
                    If bTraceLog And sFileName.Contains("TraceLog") Then
                        Try
                            If IO.File.ReadAllText(sFileName).Contains("Error") Then
                                lstLogFiles.Add(sFileName)
                            End If
                        Catch ex As Exception

                        End Try
                    End If
                End If
            Next

            If Me.AppInfo.sDefaultMailTo.Length > 0 Then
                ' With both flags set the title reads "VV" & id & "用户发送(ErrorLog)(TraceLog)". The
                ' mail is sent even when no file qualified, in which case it has no attachments.
                strTitle = "VV" & sUserMod.gVVUserID & "用户发送"
                If bErrorLog Then strTitle &= "(ErrorLog)"
                If bTraceLog Then strTitle &= "(TraceLog)"
                sRlt.strReturn = sMail.SendMail(Me.AppInfo.sDefaultMailTo, strTitle, "VV" & sUserMod.gVvUserInfo.VV_ID & "用户发送的定位日志" & bizHelpGetAppInfo(), lstLogFiles.ToArray)
                If sRlt.strReturn.Contains("发送失败") Then
                    sRlt.iReturn = -1
                Else
                    sRlt.iReturn = 1
                End If
            Else
                sRlt.iReturn = 0
            End If

        Catch ex As Exception
            PCLASS_B001.pub.clsTTrace.TraceError(ex)
            sRlt.iReturn = -1
            sRlt.strReturn = ex.Message
        End Try

        Return sRlt
    End Function

    ''' <summary>
    ''' Sends a support request to AppInfo.sDefaultMailTo with the app info appended and a copy of
    ''' the current trace file attached. iReturn is 0 when the reply contains "发送失败", -1 on
    ''' exception and 1 otherwise.
    ''' </summary>
    Public Function bizHelpSendSupportMail(ByVal strTopic As String, ByVal strContent As String) As clsTResult.rltMailSend
        Dim sFileName As String = ""
        Dim sRlt As New clsTResult.rltMailSend

        Try
            sFileName = PCLASS_B001.pub.clsTTrace.mTraceFile & ".copy"
            ' File.Copy without overwrite throws when the target exists, so a copy left by an
            ' earlier call is deleted first.
            If IO.File.Exists(sFileName) Then
                IO.File.Delete(sFileName)
            End If

            If IO.File.Exists(PCLASS_B001.pub.clsTTrace.mTraceFile) Then
                IO.File.Copy(PCLASS_B001.pub.clsTTrace.mTraceFile, sFileName)
            End If

            strContent &= bizHelpGetAppInfo()

            ' When no default recipient is configured nothing is sent, and strReturn keeps the
            ' value the new result object started with.
            If Me.AppInfo.sDefaultMailTo.Length > 0 Then
                sRlt.strReturn = sMail.SendMail(Me.AppInfo.sDefaultMailTo, "VV" & sUserMod.gVvUserInfo.VV_ID & "技术支持:" & strTopic, "VV" & sUserMod.gVvUserInfo.VV_ID & "用户发送的技术支持:" & vbCrLf & strContent, New String() {sFileName})
            End If

            If sRlt.strReturn.Contains("发送失败") Then
                sRlt.iReturn = 0
            Else
                sRlt.iReturn = 1
            End If
        Catch ex As Exception
            PCLASS_B001.pub.clsTTrace.TraceError(ex)
            sRlt.iReturn = -1
            sRlt.strReturn = ex.Message
        End Try

        Return sRlt
    End Function

    ''' <summary>
    ''' Mails the caller's topic, content and attachments to the logged-in user's own address, with
    ''' a fixed greeting line before the body. Result codes follow bizHelpSendSupportMail.
    ''' </summary>
    Public Function bizHelpSendMeMail(ByVal strTopic As String, ByVal strContent As String, ByVal strFiles() As String) As clsTResult.rltMailSend
        Dim sRlt As New clsTResult.rltMailSend
        Try
            If sUserMod.gVvUserInfo.VV_MAIL.Length > 0 Then
                sRlt.strReturn = sMail.SendMail(sUserMod.gVvUserInfo.VV_MAIL, strTopic, "来自中国微利网:" & vbCrLf & strContent, strFiles)
            End If

            If sRlt.strReturn.Contains("发送失败") Then
                sRlt.iReturn = 0
            Else
                sRlt.iReturn = 1
            End If
        Catch ex As Exception
            PCLASS_B001.pub.clsTTrace.TraceError(ex)
            sRlt.iReturn = -1
            sRlt.strReturn = ex.Message
        End Try

        Return sRlt
    End Function

    ''' <summary>
    ''' Checks the address, looks up its user and mails a six-digit reset code. The code and the
    ''' found VV_ID go back to the caller through the ByRef parameters, which are set only when a
    ''' user row is found.
    ''' </summary>
    Public Function bizHelpSendForgetPwdMail(ByVal strEmail As String, ByRef sRandomNum As String, ByRef strVV_Id As String) As clsTResult.rltMailSend
        Dim dsVVUser As New libUser.dsVVUser
        Dim sRlt As New clsTResult.rltMailSend
        Dim strContent As String
        ' Both pre-checks run outside the Try, so an exception from IsValidEmail or IsExistByEMail
        ' reaches the caller instead of becoming iReturn -1.
        If sMail.IsValidEmail(strEmail) = False Then
            sRlt.strReturn = "邮箱格式不正确"
            sRlt.iReturn = 0
            Return sRlt
        End If

        If sUserMod.sVVUser.IsExistByEMail(strEmail) = False Then
            sRlt.strReturn = "没有该邮箱用户"
            sRlt.iReturn = 0
            Return sRlt
        End If

        Try
            dsVVUser = sUserMod.sVVUser.GetUserPropByEmail(dsVVUser, strEmail)
            If sSpxxMod.sSpxx.IsNotRowNull(dsVVUser) Then
                ' Only the first matching row is used when several rows come back for the address.
                Dim drUser As libUser.dsVVUser.VVUSERSRow = CType(dsVVUser.VVUSERS.Rows(0), libUser.dsVVUser.VVUSERSRow)
                strVV_Id = drUser.VV_ID

                Using aRandom As New Security.Cryptography.RNGCryptoServiceProvider
                    Dim bytRandom(3) As Byte
                    aRandom.GetBytes(bytRandom)
                    ' Mod binds tighter than +, so the code is 100000 plus the random UInt32 mod
                    ' 899999. For example, a raw value of 1000000 gives 100000 + 100001 = 200001.
                    ' Every result lies between 100000 and 999998, so it is always six digits.
                    sRandomNum = CStr(100000 + BitConverter.ToUInt32(bytRandom, 0) Mod 899999UI)
                End Using

                strContent = "尊敬的示例商务网VV:" & strVV_Id & "用户:" & vbCrLf & "您的重置示例软件登陆密码校验码为:" & sRandomNum & vbCrLf & "您于" & Now.ToString & "进行该操作。" & vbCrLf & "示例商务网vendor.example"

                ' iReturn is 1 when the reply lacks "发送失败". It is 0 on that reply or when no user
                ' row came back, and -1 on exception.
                sRlt.strReturn = sMail.SendMail(strEmail, "示例商务网:重置VV用户:" & strVV_Id & "密码", strContent, New String() {})
                If sRlt.strReturn.Contains("发送失败") Then
                    sRlt.iReturn = 0
                Else
                    sRlt.iReturn = 1
                End If
            Else
                sRlt.strReturn = "没有该VV用户"
                sRlt.iReturn = 0
            End If

        Catch ex As Exception
            PCLASS_B001.pub.clsTTrace.TraceError(ex)
            sRlt.iReturn = -1
            sRlt.strReturn = ex.Message
        End Try

        Return sRlt
    End Function

    ''' <summary>
    ''' Mobile counterpart of bizHelpSendForgetPwdMail. It runs the same checks, makes the same
    ''' six-digit code and sends it by SMS, returning the code and VV_ID through the ByRef
    ''' parameters.
    ''' </summary>
    Public Function bizHelpSendForgetPwdMobile(ByVal strMobile As String, ByRef sRadNum As String, ByRef sVV_Id As String) As clsTResult.rltSmsSend
        Dim dsVVUser As New libUser.dsVVUser
        Dim sRlt As New clsTResult.rltSmsSend
        Dim strContent As String

        ' Only the length is checked, so any 11-character string passes. A Nothing strMobile
        ' throws here, outside the Try.
        If strMobile.Length <> 11 Then
            sRlt.strReturn = "手机格式不正确"
            sRlt.iReturn = 0
            Return sRlt
        End If
        If sUserMod.sVVUser.IsExistByPhone(strMobile) = False Then
            sRlt.strReturn = "没有该手机用户"
            sRlt.iReturn = 0
            Return sRlt
        End If

        Try
            dsVVUser = sUserMod.sVVUser.GetUserPropByMobile(dsVVUser, strMobile)
            If sSpxxMod.sSpxx.IsNotRowNull(dsVVUser) Then
                Dim drUser As libUser.dsVVUser.VVUSERSRow = CType(dsVVUser.VVUSERS.Rows(0), libUser.dsVVUser.VVUSERSRow)
                sVV_Id = drUser.VV_ID

                Using aRandom As New Security.Cryptography.RNGCryptoServiceProvider
                    Dim bytRandom(3) As Byte
                    aRandom.GetBytes(bytRandom)
                    sRadNum = CStr(100000 + BitConverter.ToUInt32(bytRandom, 0) Mod 899999UI)
                End Using

                strContent = "重置示例软件登陆密码校验码" & sRadNum & "。您于" & Now.ToString & "进行该操作。示例商务网vendor.example"

                ' The SMS goes out under the found user's own VV_ID and VV_PWD, not the logged-in
                ' user's. Success is the absence of "出错" in the reply.
                sRlt.strReturn = sUserMod.sVVUser.SendSms(strContent, strMobile, drUser.VV_ID, drUser.VV_PWD)
                If sRlt.strReturn.Contains("出错") Then
                    sRlt.iReturn = 0
                Else
                    sRlt.iReturn = 1
                End If
            Else
                sRlt.strReturn = "没有该VV用户"
                sRlt.iReturn = 0
            End If

        Catch ex As Exception
            PCLASS_B001.pub.clsTTrace.TraceError(ex)
            sRlt.iReturn = -1
            sRlt.strReturn = ex.Message
        End Try

        Return sRlt
    End Function

    ''' <summary>
    ''' Checks topic and question, saves the question as a document row owned by the logged-in user,
    ''' then mails support about it. iReturn is 1 when the insert reports rows, 0 on empty input or
    ''' a failed insert, and -1 on exception.
    ''' </summary>
    Public Function bizHelpUserQuestion(ByVal strTopic As String, ByVal strQuestion As String) As clsTResult.rltCommon
        Dim sRltCommon As New clsTResult.rltCommon

        Try
            If strTopic.Length = 0 Then
                ' The message box is skipped when IsTesting is set, so test runs get the same
                ' result without a blocking dialog.
                If IsTesting = False Then
                    MsgBox("请您填写问题标题", MsgBoxStyle.OkOnly, "示例商务网")
                End If
                sRltCommon.iReturn = 0
                sRltCommon.strReturn = "请您填写问题标题"
                Return sRltCommon
            End If

            If strQuestion.Length = 0 Then
                If IsTesting = False Then
                    MsgBox("请您填写疑问内容", MsgBoxStyle.OkOnly, "示例商务网")
                End If

                sRltCommon.iReturn = 0
                sRltCommon.strReturn = "请您填写疑问内容"
                Return sRltCommon
            End If

            Dim dsVVUser As New libUser.dsVVUser
            dsVVUser = sUserMod.sVVUser.GetUserProp(dsVVUser, sUserMod.gVVUserID)

            ' VVUSERS(0) needs the lookup to have returned a row. With none, the indexing throws
            ' and the method returns -1 before anything is saved.
            Dim strPerson As String = "VV号:" & sUserMod.gVVUserID & vbCrLf & "邮箱:" & dsVVUser.VVUSERS(0).VV_MAIL & vbCrLf & "手机:" & dsVVUser.VVUSERS(0).VV_MOBILE & vbCrLf & "联系:" & dsVVUser.VVUSERS(0).CONT & vbCrLf & "疑问:" & strQuestion
            Dim dsWdxx As New libUser.dsWdxx
            Dim drWdxx As libUser.dsWdxx.文档信息Row
            drWdxx = dsWdxx.文档信息.NewRow
            With drWdxx
                .内容 = strQuestion
                .所有人 = sUserMod.gVvUserInfo.VV_ID.ToString
                .操作ID = sComm.GetCZID("311")
                .操作员 = sUserMod.gVvUserInfo.VV_ID.ToString
                ' The title holds the VV number followed by the whole strPerson block, so the
                ' question text appears in both the title and the content.
                .标题 = "VV" & sUserMod.gVVUserID & ":" & strPerson
                .共享等级 = 1
                .删除 = False
                .操作时间 = DateTime.Now.ToString
                .父节点ID = "1601"
                .节点类型 = 1
                .修改人员 = sUserMod.gVvUserInfo.VV_ID.ToString
                .修改时间 = DateTime.Now.ToString
            End With

            ' The row is added to the local dataset before InsertQry receives the row itself. A
            ' count above zero from InsertQry decides success.
            dsWdxx.文档信息.Add文档信息Row(drWdxx)

            If sUserMod.sVVUser.InsertQry(drWdxx) > 0 Then
                sRltCommon.strReturn = "问题已提交成功，您可以通过任何一款示例软件或是示例网站(http://www.vendor.example)或示例手机网(http://wap.vendor.example)查看所提交的疑问以及处理建议"
                sRltCommon.iReturn = 1
            Else
                sRltCommon.strReturn = "保存失败!请重试或联系在线技术支持"
                sRltCommon.iReturn = 0
            End If
            ' The support mail is sent whether or not the save succeeded, with iReturn in its
            ' subject, and its own result is ignored.
            bizHelpSendSupportMail("用户" & sUserMod.gVVUserID & "提交疑问需要解答,数据提交结果:" & sRltCommon.iReturn, strPerson)
        Catch ex As Exception
            PCLASS_B001.pub.clsTTrace.TraceError(ex)
            sRltCommon.iReturn = -1
            sRltCommon.strReturn = ex.Message
        End Try
        Return sRltCommon
    End Function

    ''' <summary>
    ''' Works out the next end date, the GetSQMByDate value for that date, and the price for
    ''' extending by dAddMonth months.
    ''' </summary>
    Public Function bizSoftRegGetSqmCode(ByVal strEndDateIn As String, ByVal dAddMonth As Decimal) As clsTResult.rltSoftReg
        Dim sRltSoftReg As New clsTResult.rltSoftReg

        Try
            ' The body runs unless both sAppName and sVerType are Nothing, so it still proceeds
            ' with only one of them set.
            If Not (IsNothing(Me.AppInfo.sAppName) And IsNothing(Me.AppInfo.sVerType)) Then
                ' An end date already in the past is replaced by today, so the extension counts
                ' from today.
                If DateTime.Parse(strEndDateIn) < Today Then
                    sRltSoftReg.strEndDate = Today.ToString("yyyy-MM-dd")
                Else
                    sRltSoftReg.strEndDate = strEndDateIn
                End If
                Dim dtEndDate As DateTime = DateTime.Parse(sRltSoftReg.strEndDate)
                ' Convert.ToInt32 rounds half to even, so dAddMonth 2.5 adds 2 months and 3.5 adds
                ' 4. The price calls below still receive the unrounded dAddMonth.
                Dim dtEndDateNext As DateTime = dtEndDate.AddMonths(Convert.ToInt32(dAddMonth))
                sRltSoftReg.strNextEndDate = dtEndDateNext.ToString("yyyy-MM-dd")
                sRltSoftReg.strSQM = sUserMod.sVVUser.GetSQMByDate(Me.AppInfo.sAppName, Me.AppInfo.sVerType, sRltSoftReg.strNextEndDate)

                ' The rate passed to bizSoftRegGetPayValue depends on both app and version. FRE
                ' and unknown versions cost "0". An unknown app leaves strPayMoney untouched, yet
                ' iReturn still becomes 1.
                Select Case Me.AppInfo.sAppName
                    Case "SPOS"
                        Select Case Me.AppInfo.sVerType
                            Case "VIP"
                                sRltSoftReg.strPayMoney = bizSoftRegGetPayValue(dAddMonth, 10)
                            Case "NOR"
                                sRltSoftReg.strPayMoney = bizSoftRegGetPayValue(dAddMonth, 10)
                            Case "FRE"
                                sRltSoftReg.strPayMoney = "0"
                            Case Else
                                sRltSoftReg.strPayMoney = "0"
                        End Select
                    Case "SSSM"
                        Select Case Me.AppInfo.sVerType
                            Case "VIP"
                                sRltSoftReg.strPayMoney = bizSoftRegGetPayValue(dAddMonth, 20)
                            Case "NOR"
                                sRltSoftReg.strPayMoney = bizSoftRegGetPayValue(dAddMonth, 10)
                            Case "FRE"
                                sRltSoftReg.strPayMoney = "0"
                            Case Else
                                sRltSoftReg.strPayMoney = "0"
                        End Select
                    Case "NPOS"
                        Select Case Me.AppInfo.sVerType
                            Case "VIP"
                                sRltSoftReg.strPayMoney = bizSoftRegGetPayValue(dAddMonth, 20)
                            Case "NOR"
                                sRltSoftReg.strPayMoney = bizSoftRegGetPayValue(dAddMonth, 20)
                            Case "FRE"
                                sRltSoftReg.strPayMoney = "0"
                            Case Else
                                sRltSoftReg.strPayMoney = "0"
                        End Select
                    Case "NSSM"
                        Select Case Me.AppInfo.sVerType
                            Case "VIP"
                                sRltSoftReg.strPayMoney = bizSoftRegGetPayValue(dAddMonth, 40)
                            Case "NOR"
                                sRltSoftReg.strPayMoney = bizSoftRegGetPayValue(dAddMonth, 20)
                            Case "FRE"
                                sRltSoftReg.strPayMoney = "0"
                            Case Else
                                sRltSoftReg.strPayMoney = "0"
                        End Select
                    Case "WPOS"
                        Select Case Me.AppInfo.sVerType
                            Case "VIP"
                                sRltSoftReg.strPayMoney = bizSoftRegGetPayValue(dAddMonth, 30)
                            Case "NOR"
                                sRltSoftReg.strPayMoney = bizSoftRegGetPayValue(dAddMonth, 30)
                            Case "FRE"
                                sRltSoftReg.strPayMoney = "0"
                            Case Else
                                sRltSoftReg.strPayMoney = "0"
                        End Select
                    Case "WSSM"
                        Select Case Me.AppInfo.sVerType
                            Case "VIP"
                                sRltSoftReg.strPayMoney = bizSoftRegGetPayValue(dAddMonth, 60)
                            Case "NOR"
                                sRltSoftReg.strPayMoney = bizSoftRegGetPayValue(dAddMonth, 30)
                            Case "FRE"
                                sRltSoftReg.strPayMoney = "0"
                            Case Else
                                sRltSoftReg.strPayMoney = "0"
                        End Select
                End Select
                sRltSoftReg.iReturn = 1
            Else
                sRltSoftReg.iReturn = -1
            End If
        Catch ex As Exception
            ' An unparseable date string or a failing lookup ends here with -1 and no trace entry.
            sRltSoftReg.iReturn = -1
        End Try

        Return sRltSoftReg
    End Function
    ''' <summary>
    ''' Decides the POS registration state from two per-computer parameters whose names come from
    ''' getSQMName and GetZCMName for the current app and version.
    ''' </summary>
    Public Function bizSoftRegCheckPosReg() As clsTResult.rltSoftReg
        Dim sRltSoftReg As New clsTResult.rltSoftReg

        Try
            Dim strPosSqm As String = sUserMod.sVVUser.getSQMName(Me.AppInfo.sAppName, Me.AppInfo.sVerType)
            Dim strPosZcm As String = sUserMod.sVVUser.GetZCMName(Me.AppInfo.sAppName, Me.AppInfo.sVerType)
            Dim strPosSqmValue As String = sSpxxMod.sCsb.GetGlobalParaMemo(strPosSqm, libSpxx.clsTCsb.EffectRange.ComputerName)
            Dim strPosZcmValue As String = sSpxxMod.sCsb.GetGlobalParaMemo(strPosZcm, libSpxx.clsTCsb.EffectRange.ComputerName)

            Dim bReturn As Boolean

            ' A non-empty ZCM value always decides the result through IsSoftRegByZcmV2. The SQM
            ' value is consulted only when the ZCM value is empty.
            If strPosZcmValue.Length > 0 Then
                bReturn = sUserMod.sVVUser.IsSoftRegByZcmV2(Me.AppInfo.sAppName, Me.AppInfo.sVerType, strPosZcmValue)
                If bReturn = True Then
                    sRltSoftReg.strFormText = "POS销售终端"
                    sRltSoftReg.bShowRegForm = False
                    sRltSoftReg.iReturn = 1
                Else
                    sRltSoftReg.strFormText = "POS销售终端(请注册)"
                    sRltSoftReg.bShowRegForm = True
                    sRltSoftReg.iReturn = 0
                End If
            Else
                strPosSqmValue = sUserMod.sVVUser.DescRegNumV2(strPosSqmValue)
                ' A value from DescRegNumV2 that begins with fifteen zeros counts as an expired
                ' trial and asks for the registration form.
                If strPosSqmValue.StartsWith("000000000000000") Then
                    sRltSoftReg.strFormText = "POS销售终端(试用期过,请注册)"
                    sRltSoftReg.bShowRegForm = True
                    sRltSoftReg.iReturn = 0
                Else
                    sRltSoftReg.strFormText = "POS销售终端(试用期)"
                    sRltSoftReg.bShowRegForm = False
                    ' During the trial the transformed value is written back under the same
                    ' parameter name for this computer, so the next check reads it instead of the
                    ' earlier one. iReturn stays 0 in both trial branches, so 1 only means
                    ' registered.
                    sSpxxMod.sCsb.InsertGlobalParaMemo(strPosSqm, strPosSqmValue, libSpxx.clsTCsb.EffectRange.ComputerName)
                    sRltSoftReg.iReturn = 0
                End If
            End If
        Catch ex As Exception
            ' Unlike bizSoftRegCheckSsmReg, an exception here is not traced and bShowRegForm keeps
            ' its initial value.
            sRltSoftReg.iReturn = -1
        End Try
        Return sRltSoftReg
    End Function
    ''' <summary>
    ''' Makes the same decision as bizSoftRegCheckPosReg. Here the form text is built from
    ''' AppInfo.strAppName, and newAppInfo.iSoftReg records the outcome: 1 registered, 0 trial, -1
    ''' unregistered or expired.
    ''' </summary>
    Public Function bizSoftRegCheckSsmReg() As clsTResult.rltSoftReg
        Dim sRltSoftReg As New clsTResult.rltSoftReg
        Try
            Dim strSsmSqm As String = sUserMod.sVVUser.getSQMName(Me.AppInfo.sAppName, Me.AppInfo.sVerType)
            Dim strPosZcm As String = sUserMod.sVVUser.GetZCMName(Me.AppInfo.sAppName, Me.AppInfo.sVerType)
            Dim strSsmSqmValue As String = sSpxxMod.sCsb.GetGlobalParaMemo(strSsmSqm, libSpxx.clsTCsb.EffectRange.ComputerName)
            Dim strPosZcmValue As String = sSpxxMod.sCsb.GetGlobalParaMemo(strPosZcm, libSpxx.clsTCsb.EffectRange.ComputerName)

            Dim bReturn As Boolean
            If strPosZcmValue.Length > 0 Then
                bReturn = sUserMod.sVVUser.IsSoftRegByZcmV2(Me.AppInfo.sAppName, Me.AppInfo.sVerType, strPosZcmValue)
                If bReturn = True Then
                    newAppInfo.iSoftReg = 1
                    sRltSoftReg.strFormText = Me.AppInfo.strAppName
                    sRltSoftReg.iReturn = 1
                    sRltSoftReg.bShowRegForm = False
                Else
                    newAppInfo.iSoftReg = -1
                    sRltSoftReg.strFormText = Me.AppInfo.strAppName & "(请注册)"
                    sRltSoftReg.iReturn = 0
                    sRltSoftReg.bShowRegForm = True
                End If
            Else
                strSsmSqmValue = sUserMod.sVVUser.DescRegNumV2(strSsmSqmValue)
                If strSsmSqmValue.StartsWith("000000000000000") Then
                    newAppInfo.iSoftReg = -1
                    sRltSoftReg.strFormText = Me.AppInfo.strAppName & "(试用期过,请注册)"
                    sRltSoftReg.iReturn = 0
                    sRltSoftReg.bShowRegForm = True
                Else
                    newAppInfo.iSoftReg = 0
                    sRltSoftReg.strFormText = Me.AppInfo.strAppName & "(试用期)"
                    sRltSoftReg.bShowRegForm = False
                    sSpxxMod.sCsb.InsertGlobalParaMemo(strSsmSqm, strSsmSqmValue, libSpxx.clsTCsb.EffectRange.ComputerName)
                    sRltSoftReg.iReturn = 0
                End If
            End If

        Catch ex As Exception
            PCLASS_B001.pub.clsTTrace.TraceError(ex)
            sRltSoftReg.iReturn = -1
            ' On any exception the registration form is requested, so a failed check doesn't hide
            ' the form.
            sRltSoftReg.bShowRegForm = True
        End Try

        Return sRltSoftReg
    End Function
    ''' <summary>
    ''' Refills the caller's dataset with the logged-in user's spend rows from the last 30 days. It
    ''' returns their count, 0 when there are none, or -1 on exception.
    ''' </summary>
    Public Function bizSoftRegShowSpendDetail(ByRef dsVVSpendIn As libUser.dsVVSpend) As Integer
        ' The filter is a SQL expression in which getdate()-30 means 30 days before the database
        ' server's current time.
        Dim strFilterSpend As String = "vv_id='" & sUserMod.gVvUserInfo.VV_ID & "' and CrDate >getdate()-30 "
        Try
            ' Clearing first keeps rows from an earlier call from piling up, since Merge adds to
            ' whatever the dataset already holds.
            dsVVSpendIn.Clear()
            dsVVSpendIn.Merge(sUserMod.sVVUser.GetVVSpend(dsVVSpendIn, strFilterSpend))
            If sSpxxMod.sSpxx.IsNotRowNull(dsVVSpendIn) Then
                Return dsVVSpendIn.VW_VVSPENDS.Rows.Count
            Else
                Return 0
            End If
        Catch ex As Exception
            PCLASS_B001.pub.clsTTrace.TraceError(ex)
            Return -1
        End Try
    End Function

End Class
