Imports PCLASS_C001.pub
Imports PCLASS_B001.pub
Imports libSpxx.pub
Imports libGSpxx.pub
Imports libUser.pub
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel

Imports System.Data
Imports System.Data.SqlClient
Imports System.Threading

Imports libUser.pub.clsTResult
Imports System.IO

Imports System.Net
Imports System.Net.Security
Imports System.Reflection
Imports System.Diagnostics

Partial Public Class clsTBizSpxx

    ''' <summary>
    ''' Shows the current user's talk rows oldest first. 操作员 holds a comma-wrapped list of IDs, so
    ''' '%,id,%' matches whole IDs only. Returns 1 when the box ends with text, 0 when it is empty,
    ''' and -1 on error.
    ''' </summary>
    Public Function bizTalkShowTalkHis(ByVal strShowCount As String, ByVal txtHis As System.Windows.Forms.TextBox) As Integer
        Dim iReturn As Integer
        Dim dsTalk As New DataSet
        Dim drTalk As DataRow
        Dim strHis As String
        Dim iShowCount As Integer
        Try
            If IsDbReady Then
                iShowCount = 25
                ' Unknown choices fall back to 25; "所有" is capped at 1000 rows.
                Select Case strShowCount
                    Case "25"
                        iShowCount = 25
                    Case "50"
                        iShowCount = 50
                    Case "100"
                        iShowCount = 100
                    Case "200"
                        iShowCount = 200
                    Case "所有"
                        iShowCount = 1000
                    Case Else
                        iShowCount = 25
                End Select
                ' Single quotes in the ID are doubled so it stays inside the SQL literal; rows
                ' come newest first by 操作ID.
                dsTalk = sUserMod.sVVUser.GetVVTalkList(dsTalk, iShowCount, "操作员 like '%," & Replace(sUserMod.gVVUserID, "'", "''") & ",%'", "操作ID desc")
            End If
            strHis = ""
            If sUserMod.sVVUser.IsNotRowNull(dsTalk) Then
                ' The box is cleared only when rows exist; with no rows the earlier text stays and
                ' still counts as success below.
                txtHis.Clear()
                For Each drTalk In dsTalk.Tables(0).Rows
                    ' Each row is prepended: with the newest row N followed by an older row O, the
                    ' text becomes O then N, so the newest sits at the bottom, where the caret is
                    ' moved.
                    strHis = CStr(drTalk("操作时间")) & "," & drTalk("修改人员") & vbCrLf & drTalk("内容") & vbCrLf & strHis
                Next
                txtHis.Text = strHis
                txtHis.SelectionStart = txtHis.Text.Length
                txtHis.SelectionLength = 0
                txtHis.ScrollToCaret()
            End If
            If txtHis.Text.Length > 0 Then
                iReturn = 1
            Else
                iReturn = 0
            End If
        Catch ex As Exception
            PCLASS_B001.pub.clsTTrace.TraceError(ex)
            iReturn = -1
        End Try
        Return iReturn
    End Function

    ''' <summary>
    ''' Queues four endless loops on the thread pool and returns at once; the loops hold their pool
    ''' threads for the life of the process.
    ''' </summary>
    Public Sub MainThread()
        Try
            ThreadPool.QueueUserWorkItem(New WaitCallback(AddressOf ThreadProcBack))
            ThreadPool.QueueUserWorkItem(New WaitCallback(AddressOf ThreadProcAds))
            ThreadPool.QueueUserWorkItem(New WaitCallback(AddressOf ThreadProcDownFile))
            ThreadPool.QueueUserWorkItem(New WaitCallback(AddressOf ThreadProcSendMails))
        Catch ex As Exception
            PCLASS_B001.pub.clsTTrace.TraceError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Each cycle waits a minute, posts bizAdsRunning to the UI context captured by
    ''' bizAdsSetAdsense, then waits a random time around strAdsPeriod ms.
    ''' </summary>
    Public Sub ThreadProcAds(ByVal stateInfo As Object)
        Dim iOffset, iPeriod As Integer
        Dim objRandom As Random
        Dim iSleep As Integer
        Do While True
            Try
                Thread.Sleep(60000)
                '浏览器属于界面线程, 广告在界面线程上轮换
                If Not IsNothing(wbContext) Then wbContext.Post(Sub(o) bizAdsRunning(), Nothing)
                objRandom = New Random()
                If IsNumeric(AppInfo.strAdsPeriod) Then
                    iPeriod = CInt(AppInfo.strAdsPeriod)
                    iOffset = CInt(iPeriod * 0.2)
                    ' Example: strAdsPeriod "60000" gives an offset of 12000 and a wait of 48000
                    ' to 71999 ms; a non-numeric setting waits 40 to 80 seconds.
                    iSleep = objRandom.Next(iPeriod - iOffset, iPeriod + iOffset)
                Else
                    iSleep = objRandom.Next(40000, 80000)
                End If
                Thread.Sleep(iSleep)
            Catch ex As Exception
                ' Errors are logged and the loop keeps going.
                PCLASS_B001.pub.clsTTrace.TraceError(ex)
            End Try
        Loop
    End Sub

    ''' <summary>
    ''' Runs bizBackDealData, which advances iDoCount through ByRef, then waits ten minutes; in
    ''' testing it returns after the first pass and its wait.
    ''' </summary>
    Public Sub ThreadProcBack(ByVal stateInfo As Object)
        Dim iDoCount As Integer = 0
        Do While True
            bizBackDealData(iDoCount)
            Thread.Sleep(600000)
            If IsTesting Then
                Return
            End If
        Loop
    End Sub

    ''' <summary>
    ''' The first update check comes one minute after start; after that, one comes every four hours
    ''' and one minute.
    ''' </summary>
    Public Sub ThreadProcDownFile(ByVal stateInfo As Object)
        Do While True
            Thread.Sleep(60000)
            bizDownUpdateByCAB()
            Thread.Sleep(14400000)
        Loop
    End Sub

    ''' <summary>
    ''' Each minute, sends waiting mails first, then waiting SMS messages.
    ''' </summary>
    Public Sub ThreadProcSendMails(ByVal stateInfo As Object)
        Do While True
            Thread.Sleep(60000)
            bizHelpSendMails()
            bizHelpSendSmss()
        Loop
    End Sub

    ''' <summary>
    ''' Deletes old local rows, loads pending SQL, runs it on the remote side, records the outcome
    ''' locally, and deletes old rows again. Returns the number of failed steps (0 to 4), or -1 on
    ''' an exception; only the two remote-side failures are added to iReturnIn.
    ''' </summary>
    Public Function bizBackDealDataDbSQL(ByRef iReturnIn As Integer) As Integer
        Dim iReturn As Integer
        Dim dsDbSql As New DataSet
        Dim iErrCount As Integer = 0
        Try
            If sSpxxMod.sSpxx.DelDbSqlOldData() < 0 Then iErrCount += 1
            dsDbSql = sSpxxMod.sSpxx.GetDbSQLDs(dsDbSql)
            If sSpxxMod.sGSpxx.ExecuteDbSql_Net(dsDbSql) < 0 Then
                iReturnIn += 1
                iErrCount += 1
            End If
            If sSpxxMod.sSpxx.UpdateDbSql_ExNetSql(dsDbSql) < 0 Then
                iReturnIn += 1
                iErrCount += 1
            End If
            If sSpxxMod.sSpxx.DelDbSqlOldData() < 0 Then iErrCount += 1
            iReturn = iErrCount
        Catch ex As Exception
            PCLASS_B001.pub.clsTTrace.TraceError(ex)
            iReturn = -1
        End Try
        Return iReturn
    End Function

    ''' <summary>
    ''' Uploads the user's local products that are missing remotely: the local barcodes, minus those
    ''' the remote side already has, are expanded to full local rows and inserted. Returns 1 on a
    ''' failed insert, 0 otherwise, and -1 on an exception.
    ''' </summary>
    Public Function bizBackDealDataSpxx(ByRef iReturnIn As Integer) As Integer
        Dim dsSptm As New DataSet
        Dim dsLocalSpxx As New libSpxx.dsSpxx
        Dim iReturn As Integer = 0
        Try
            If IsDbReady Then
                dsSptm = sSpxxMod.sSpxx.GetLocalSpxxSptm(sUserMod.gVVUserID)
                dsSptm = sSpxxMod.sGSpxx.GetSptmNotInRemoteSpxx(dsSptm, sUserMod.gVVUserID)
                dsLocalSpxx = sSpxxMod.sSpxx.GetLocalSpxxFromDsSptm(dsSptm)
                If sSpxxMod.sGSpxx.InsertLocalSpxxToRemote(dsLocalSpxx) < 0 Then
                    iReturnIn += 1
                    iReturn += 1
                End If
            End If
        Catch ex As Exception
            PCLASS_B001.pub.clsTTrace.TraceError(ex)
            iReturn = -1
        Finally
            dsSptm = Nothing
            dsLocalSpxx = Nothing
        End Try
        Return iReturn
    End Function

    ''' <summary>
    ''' Reports the local IP and app version and the work group, then fetches the mail and talk
    ''' counts; each failed call adds one to the result, which is also added to iReturnIn.
    ''' </summary>
    Public Function bizBackDealDataUserInfo(ByRef iReturnIn As Integer) As Integer
        Dim iReturn As Integer
        Dim objHost As New PCLASS_C001.pub.clsTHost
        iReturn = 0
        Dim strLocalIp, strAppVer As String
        Try
            strLocalIp = objHost.LocalIp()
            ' The version reported is the app's type name followed directly by its product
            ' version.
            strAppVer = AppInfo.sAppNameType & AppInfo.strProductVer
            If sUserMod.sVVUser.SetVVUserLogInfo(sUserMod.gVVUserID, strLocalIp, strAppVer) < 0 Then iReturn += 1
            If sUserMod.sVVUser.SetVVUserWorkGroup(CStr(sUserMod.gVvUserInfo.VV_ID), sUserMod.gVvCoId) < 0 Then iReturn += 1
            If sUserMod.sVVUser.GetDMailCount(sUserMod.gVVUserID, newAppInfo.iMsgCount) < 0 Then iReturn += 1
            If sUserMod.sVVUser.GetTlkCount(sUserMod.gVVUserID, newAppInfo.iTalkCount) < 0 Then iReturn += 1
            iReturnIn += iReturn
        Catch ex As Exception
            PCLASS_B001.pub.clsTTrace.TraceError(ex)
            iReturnIn += 1
            ' Counts already made are lost here: iReturnIn gets only one more.
            iReturn = -1
        Finally
            objHost = Nothing
        End Try
        Return iReturn
    End Function

    ''' <summary>
    ''' Copies the database file into DbBackupPath when automatic backup is on and the period has
    ''' passed, then deletes old .dat files. Returns 1 when the file named for this run exists, 0
    ''' otherwise, and -1 on an exception.
    ''' </summary>
    Public Function bizBackDealDataAutoDBBackup(ByRef iReturnIn As Integer) As Integer
        Dim iReturn As Integer
        Dim strBackupPath As String = ""
        Dim strAutoBak As String = ""
        Dim strBakPeriod As String = ""
        Dim strDelDays As String = ""
        iReturn = 0
        Dim iBakPeriod, iDelDays As Integer
        Dim strBackupTime, strBackupFile, strFileName As String
        Dim arrFiles As String()
        If AppInfo.iSoftReg < 0 Then
            Return 0
        Else
            Try
                ' StandAlone and NetServer share values with their aliases in EnumAppType
                ' (StandAlone = SSSM = Client = 1), so those app types match too.
                If AppType = PCLASS_B001.pub.EnumAppType.StandAlone Or AppType = PCLASS_B001.pub.EnumAppType.NetServer Then
                    strAutoBak = sSpxxMod.sCsb.GetGlobalParaMemo("bAutoBak", libSpxx.clsTCsb.EffectRange.All)
                    If strAutoBak.ToLower() = "true" Then
                        strBackupPath = sSpxxMod.sCsb.GetGlobalParaMemo("DbBackupPath", libSpxx.clsTCsb.EffectRange.All)
                        strBakPeriod = sSpxxMod.sCsb.GetGlobalParaMemo("iBakPeriod", libSpxx.clsTCsb.EffectRange.All)
                        strDelDays = sSpxxMod.sCsb.GetGlobalParaMemo("iDelDays", libSpxx.clsTCsb.EffectRange.All)
                        If IsNumeric(strBakPeriod) Then
                            iBakPeriod = CInt(strBakPeriod)
                            strBackupTime = ""
                            strBackupTime = sSpxxMod.sCsb.GetGlobalParaMemo("sBackupTime", libSpxx.clsTCsb.EffectRange.All)
                            ' The name carries the time down to the second, so each second has one
                            ' file name.
                            strFileName = "ydsale" & DateTime.Now.ToString("yyMMddHHmmss")
                            strBackupFile = strBackupPath & "\" & strFileName & ".dat"
                            ' No recorded time means no backup yet, so one is made at once.
                            If String.IsNullOrEmpty(strBackupTime) Then
                                ' File.Copy without overwrite throws if a file of the same name
                                ' exists; the catch below then returns -1.
                                File.Copy(AppInfo.strDbServer, strBackupFile)
                                sSpxxMod.sCsb.InsertGlobalParaMemo("sBackupTime", Now.ToString(), libSpxx.clsTCsb.EffectRange.All)
                            Else
                                ' Example: with iBakPeriod 24, a copy is made only once now is
                                ' more than 24 hours after the recorded sBackupTime; the time is
                                ' written and parsed in the current culture.
                                If DateTime.Compare(Now, DateTime.Parse(strBackupTime).AddHours(iBakPeriod)) > 0 Then
                                    File.Copy(AppInfo.strDbServer, strBackupFile)
                                    sSpxxMod.sCsb.InsertGlobalParaMemo("sBackupTime", Now.ToString(), libSpxx.clsTCsb.EffectRange.All)
                                End If
                            End If
                            Thread.Sleep(3000)
                            ' When no copy was due, this run's new name doesn't exist, so the
                            ' result is 0.
                            If File.Exists(strBackupFile) Then
                                iReturn = 1
                            Else
                                iReturn = 0
                            End If
                        End If
                        ' Runs whether or not iBakPeriod is numeric.
                        If IsNumeric(strDelDays) Then
                            iDelDays = CInt(strDelDays)
                            arrFiles = Directory.GetFiles(strBackupPath)
                            For Each strFile As String In arrFiles
                                ' Example: with iDelDays 7, .dat files created before midnight
                                ' seven days ago are deleted; other files stay.
                                If DateTime.Compare(File.GetCreationTime(strFile), Today.AddDays(iDelDays * -1)) < 0 And strFile.EndsWith(".dat") Then File.Delete(strFile)
                            Next
                        End If
                    End If
                End If
            Catch ex As Exception
                PCLASS_B001.pub.clsTTrace.TraceError(ex)
                iReturnIn += 1
                iReturn = -1
            End Try
            Return iReturn
        End If
    End Function

    ''' <summary>
    ''' Runs one pass, and iDoCount picks its tasks. With ten-minute passes, Mod 6 means hourly, Mod
    ''' 12 every two hours and Mod 24 every four hours. Returns the number of failed tasks, 0 when
    ''' the database is down, and -1 on an exception.
    ''' </summary>
    Public Function bizBackDealData(ByRef iDoCount As Integer) As Integer
        Dim iReturn As Integer = 0
        Dim strUserInfo As String
        Try
            PCLASS_B001.pub.clsTTrace.TraceInformation("开始执行第" & iDoCount.ToString() & "次同步操作...")
            ' The readiness found here is also pushed to sGCsb and sGSpxx, and it is what the
            ' other methods of this class check.
            IsDbReady = sUserMod.sVVUser.isDbConnected()
            sSpxxMod.sGCsb.IsDbReady = IsDbReady
            sSpxxMod.sGSpxx.IsDbReady = IsDbReady
            Dim rltMail As clsTResult.rltMailSend
            If IsDbReady Then
                ' Passes 0, 1 and 2 do one-time startup work; later passes reach only the modulo
                ' tasks.
                If iDoCount = 0 Then
                    If bizInitMail() < 0 Then iReturn += 1
                    bizUpdateAppByCopyReportFiles()
                End If
                If iDoCount = 1 Then
                    If sUserMod.sVVUser.CheckPassAndGetUserInfo(sUserMod.gVvUserInfo, sUserMod.gVVUserID, sUserMod.gVvUserInfo.VV_PWD) Then
                        ' The refreshed user properties are stored locally after encryption
                        ' through sEncry.
                        strUserInfo = sEncry.EncryptString(sUserMod.sVVUser.GetUserPropStr(sUserMod.gVvUserInfo))
                        sSpxxMod.sCsb.SetNewVVUserInfo(sUserMod.gVVUserID, strUserInfo)
                    End If
                End If
                If iDoCount = 2 Then
                    If AppInfo.bSendTrace Then
                        rltMail = bizHelpSendHisLogMail(1, True, False)
                        If rltMail.iReturn < 0 Then iReturn += 1
                    End If
                    If AppInfo.bSendError Then
                        rltMail = bizHelpSendHisLogMail(1, False, True)
                        If rltMail.iReturn < 0 Then iReturn += 1
                    End If
                End If
                ' Example: pass 7 gives 7 Mod 6 = 1 and 7 Mod 12 = 7, so only the user-info report
                ' runs; pass 13 runs it and the stock statistics.
                If iDoCount Mod 6 = 1 Then bizBackDealDataUserInfo(iReturn)
                If iDoCount Mod 6 = 2 Then bizBackDealDataAutoDBBackup(iReturn)
                If iDoCount Mod 12 = 1 Then
                    If sSpxxMod.sSpxx.GetSpkcTjxx() < 0 Then iReturn += 1
                End If
                If iDoCount Mod 12 = 2 Then bizBackDealDataDbSQL(iReturn)
                If iDoCount Mod 12 = 3 Then
                    If sSpxxMod.sSpxx.DoEncryptLocalSpxxSpmc() < 0 Then iReturn += 1
                End If
                ' Runs on passes 4, 28, 52 and so on.
                If iDoCount Mod 24 = 4 Then bizBackDealDataSpxx(iReturn)
                PCLASS_B001.pub.clsTTrace.TraceInformation("已执行" & iDoCount.ToString() & "次同步操作,10分钟后再次执行")
            Else
                iReturn = 0
            End If
        Catch ex As Exception
            PCLASS_B001.pub.clsTTrace.TraceError(ex)
            iReturn = -1
        Finally
            ' Incremented even when the database is down or an error occurs, so the schedule
            ' advances every pass.
            iDoCount += 1
        End Try
        Return iReturn
    End Function

    ''' <summary>
    ''' Must be called on the UI thread: its SynchronizationContext is kept for ThreadProcAds to
    ''' post to, replacing any earlier one. The browser is added and shown an ad right away.
    ''' </summary>
    Public Sub bizAdsSetAdsense(ByRef wbIn As System.Windows.Forms.WebBrowser)
        wbContext = SynchronizationContext.Current
        wbList.Add(wbIn)
        bizAdsRunning()
    End Sub

    Public Function bizAdsCheckIsRunning() As Integer
        ' The count includes disposed browsers that bizAdsRunning has not yet pruned.
        Return wbList.Count
    End Function

    Public Sub bizAdsRunning()
        Dim iAdsCount As Integer
        Dim lstAds As New ArrayList
        Dim wb As System.Windows.Forms.WebBrowser
        Dim i As Integer
        Dim objRandom As Random
        Dim iIndex As Integer
        Try
            ' The loop runs backward so that removing an item doesn't skip the next one.
            For i = wbList.Count - 1 To 0 Step -1
                If wbList(i).IsDisposed Then wbList.Remove(wbList(i))
            Next
            For Each wb In wbList
                If Not IsNothing(wb) Then
                    ' Browsers wider than they are tall get the horizontal list; square or taller
                    ' ones get the vertical list.
                    If wb.Width > wb.Height Then
                        lstAds = AppInfo.lstHorAds
                    Else
                        lstAds = AppInfo.lstVerAds
                    End If
                    If lstAds.Count > 1 Then
                        iAdsCount = lstAds.Count
                        Randomize()
                        objRandom = New Random()
                        ' Next(0, n) returns 0 to n-1, so any ad in the list can be picked.
                        iIndex = objRandom.Next(0, iAdsCount)
                        wb.Navigate(CStr(lstAds(iIndex)))
                    Else
                        ' A single ad is shown as is; an empty list leaves the browser's page
                        ' unchanged.
                        If lstAds.Count > 0 Then wb.Navigate(CStr(lstAds(0)))
                    End If
                End If
            Next
        Catch ex As Exception
            PCLASS_B001.pub.clsTTrace.TraceError(ex)
        End Try
    End Sub

    Public Function bizDownGetAppVersion(ByVal strVerIn As String) As String
        Dim strReturn As String
        Dim arrVer As String()
        Dim i As Integer
        Try
            arrVer = strVerIn.Split("."c)
            For i = 0 To arrVer.Length - 1
                arrVer(i) = arrVer(i).PadLeft(3, "0"c)
            Next
            strReturn = arrVer(0) & arrVer(1) & arrVer(2) & arrVer(3)
        Catch ex As Exception
            PCLASS_B001.pub.clsTTrace.TraceError(ex)
            strReturn = ""
        End Try
        Return strReturn
    End Function

    ''' <summary>
    ''' Downloads an http: URL into the update folder unless a file of the same name and size is
    ''' already there. Other URLs, https included, come back as the initial result.
    ''' </summary>
    Private Function bizDownGetRemoteFile(ByVal strDownRemotePathFile As String) As clsTResult.rltDownFile
        Dim rltReturn As clsTResult.rltDownFile = Nothing
        Dim strFileName, strMsg As String
        Dim arrUrl As String()
        Dim strUpdatePath As String = ""
        Dim objWebClient As WebClient
        Dim objRequest As HttpWebRequest
        Dim objResponse As HttpWebResponse
        Dim objFileInfo As FileInfo
        Dim lLocalLength As Long
        Try
            strUpdatePath = Environment.CurrentDirectory & "\update\"
            strUpdatePath = strUpdatePath.ToLower()
            strUpdatePath = strUpdatePath.Replace("\diska", "")
            strUpdatePath = strUpdatePath.Replace("\diskb", "")
            If String.IsNullOrEmpty(strDownRemotePathFile) Or String.IsNullOrEmpty(strUpdatePath) Then
                rltReturn.iReturn = 0
                Return rltReturn
            End If
        Catch ex As Exception
            PCLASS_B001.pub.clsTTrace.TraceError(ex)
        End Try
        If strDownRemotePathFile.ToLower().StartsWith("http:") Then
            objWebClient = New WebClient()
            strMsg = "正在下载微利商店文件" & strDownRemotePathFile
            Console.WriteLine(strMsg)
            Try
                arrUrl = strDownRemotePathFile.Split("/"c)
                strFileName = arrUrl(arrUrl.Length - 1)
                If Not Directory.Exists(strUpdatePath) Then Directory.CreateDirectory(strUpdatePath)
                objRequest = CType(WebRequest.Create(strDownRemotePathFile), HttpWebRequest)
                ' The response is used only for its ContentLength; a length of 0, or -1 when
                ' unknown, gives result 0 without a download.
                objResponse = CType(objRequest.GetResponse(), HttpWebResponse)
                If objResponse.ContentLength > 0 Then
                    If Not File.Exists(strUpdatePath & strFileName) Then
                        PCLASS_B001.pub.clsTTrace.TraceInformation("本地文件不存在,开始下载CAB文件")
                        objWebClient.DownloadFile(strDownRemotePathFile, strUpdatePath & strFileName)
                        PCLASS_B001.pub.clsTTrace.TraceInformation("完成下载CAB文件")
                    Else
                        objFileInfo = New FileInfo(strUpdatePath & strFileName)
                        lLocalLength = objFileInfo.Length
                        ' When the sizes differ, the old file is deleted and fetched again; equal
                        ' sizes keep it, without comparing contents.
                        If Not (objResponse.ContentLength = lLocalLength) Then
                            PCLASS_B001.pub.clsTTrace.TraceInformation("本地存在CAB文件,与远程文件大小不同，开始重新下载")
                            File.Delete(strUpdatePath & strFileName)
                            objWebClient.DownloadFile(strDownRemotePathFile, strUpdatePath & strFileName)
                            PCLASS_B001.pub.clsTTrace.TraceInformation("完成重新下载")
                        Else
                            PCLASS_B001.pub.clsTTrace.TraceInformation("本地存在CAB文件并且与远程文件大小相同跳过重新下载")
                        End If
                    End If
                    ' The path fields are filled only when the file exists after the download
                    ' step.
                    If File.Exists(strUpdatePath & strFileName) Then
                        rltReturn.iReturn = 1
                        rltReturn.strlocalUpdatePath = strUpdatePath
                        rltReturn.strLocalFileName = strFileName
                        rltReturn.strLocalPathFile = strUpdatePath & strFileName
                    Else
                        rltReturn.iReturn = 0
                    End If
                Else
                    rltReturn.iReturn = 0
                End If
                Console.WriteLine("完成文件下载:" & strFileName)
            Catch ex As Exception
                PCLASS_B001.pub.clsTTrace.TraceError(ex)
                rltReturn.iReturn = -1
            Finally
                If Not IsNothing(objResponse) Then objResponse.Close()
            End Try
        End If
        Return rltReturn
    End Function

    Private Function bizDownUpdateByMsi() As Integer
        Return 0
    End Function

    ''' <summary>
    ''' Compares the remote CAB version with the running one and, when the remote is newer,
    ''' downloads and unpacks it. Returns -1 when the database is not ready, when the local version
    ''' is newer, or on failure; 0 when they are equal; 1 after a successful unpack.
    ''' </summary>
    Public Function bizDownUpdateByCAB() As clsTResult.rltDownFile
        Dim rltReturn As clsTResult.rltDownFile = Nothing
        Dim strLocalVer, strCabUrl, strRemoteVer As String
        Dim chkBeta As System.Windows.Forms.CheckBox
        If Not IsDbReady Then
            rltReturn.iReturn = -1
            Return rltReturn
        Else
            Try
                chkBeta = New System.Windows.Forms.CheckBox()
                ' A throwaway CheckBox carries the beta setting; once set, IsBetaTesting stays
                ' True for later checks.
                bizCfgGetConfigValueByCheckBox(chkBeta, libSpxx.clsTCsb.EffectRange.All)
                If chkBeta.Checked Then IsBetaTesting = True
                If IsBetaTesting Then
                    strRemoteVer = sSpxxMod.sGCsb.GetRemoteGlobalDefine("WRICHCABVER2_T")
                Else
                    strRemoteVer = sSpxxMod.sGCsb.GetRemoteGlobalDefine("WRICHCABVER2")
                End If
                strLocalVer = bizDownGetAppVersion(GetProductVer())
                ' A text comparison of padded versions, so remote values must use the same
                ' 12-digit form. Example: local "002001010005" against remote "002001011000" is
                ' older and starts a download; a local "" from a failed parse is older than any
                ' non-empty remote.
                If strLocalVer < strRemoteVer Then
                    PCLASS_B001.pub.clsTTrace.TraceInformation("本地版本比远程版本旧，准备下载新版本:LocalAppVer:" & strLocalVer & ";RemoteAppVer:" & strRemoteVer)
                    If IsBetaTesting Then
                        strCabUrl = sSpxxMod.sGCsb.GetRemoteGlobalDefine("WRICHCAB2_T")
                    Else
                        strCabUrl = sSpxxMod.sGCsb.GetRemoteGlobalDefine("WRICHCAB2")
                    End If
                    rltReturn = bizDownGetRemoteFile(strCabUrl)
                    ' Only a positive download result leads to unpacking; otherwise the download
                    ' result is returned as is.
                    If rltReturn.iReturn > 0 Then
                        If bizUpdateAppByCAB(rltReturn.strLocalPathFile) > 0 Then
                            rltReturn.iReturn = 1
                        Else
                            rltReturn.iReturn = -1
                        End If
                    End If
                    ' The local CAB path is recorded whenever one exists, even when unpacking
                    ' failed.
                    If Not String.IsNullOrEmpty(rltReturn.strLocalPathFile) Then newAppInfo.strUpdateWrichCAB = rltReturn.strLocalPathFile
                ElseIf strLocalVer = strRemoteVer Then
                    PCLASS_B001.pub.clsTTrace.TraceInformation("本地版本不比远程版本旧跳过下载新版本:LocalAppVer:" & strLocalVer & ";RemoteAppVer:" & strRemoteVer)
                    rltReturn.iReturn = 0
                Else
                    PCLASS_B001.pub.clsTTrace.TraceInformation("本地版本比远程版本还要新，跳过下载新版本:LocalAppVer:" & strLocalVer & ";RemoteAppVer:" & strRemoteVer)
                    rltReturn.iReturn = -1
                End If
            Catch ex As Exception
                PCLASS_B001.pub.clsTTrace.TraceError(ex)
                rltReturn.iReturn = -1
                rltReturn.strReturn = ex.Message
            End Try
            Return rltReturn
        End If
    End Function

    ''' <summary>
    ''' Unpacks the CAB into the other one of the folders DiskA and DiskB and, on success, sets the
    ''' config key DISK to that folder.
    ''' </summary>
    Private Function bizUpdateAppByCAB(ByVal strLocalPathFile As String) As Integer
        Dim iReturn As Integer
        Dim strCabFile, strUpdatePath, strAppPath, strOldPath, strNewDisk, strOldDisk, strArguments, strOutput As String
        Dim objProcess As Process
        Try
            strCabFile = strLocalPathFile
            strAppPath = Assembly.GetCallingAssembly().Location
            strAppPath = System.IO.Path.GetDirectoryName(strAppPath)
            strAppPath = strAppPath.ToLower()
            strOldPath = strAppPath
            PCLASS_B001.pub.clsTTrace.TraceInformation("当前的路径为:" & strAppPath)
            ' Running from diska sends the new version to diskb; any other folder, diskb included,
            ' targets diska.
            If IO.Path.GetFileName(strAppPath) = "diska" Then
                strOldDisk = "DiskA"
                strNewDisk = "DiskB"
            Else
                strOldDisk = "DiskB"
                strNewDisk = "DiskA"
            End If
            ' Example: <root>\diska gives <root>\diskb; a folder named neither keeps its own path,
            ' so the target is a diska subfolder inside it.
            If IO.Path.GetFileName(strAppPath) = "diska" Or IO.Path.GetFileName(strAppPath) = "diskb" Then strAppPath = IO.Path.GetDirectoryName(strAppPath)
            strUpdatePath = strAppPath & "\" & strNewDisk.ToLower()
            PCLASS_B001.pub.clsTTrace.TraceInformation("更新的路径为:" & strUpdatePath)
            If Not Directory.Exists(strUpdatePath) Then Directory.CreateDirectory(strUpdatePath)
            If Not String.IsNullOrEmpty(strCabFile) Then
                PCLASS_B001.pub.clsTTrace.TraceInformation("正在解压新版本到:" & strUpdatePath)
                ' expand.exe with -f:* extracts every file of the CAB into the target folder.
                strArguments = """" & strCabFile & """ -f:* """ & strUpdatePath & """"
                objProcess = New Process()
                objProcess.StartInfo.FileName = "expand.exe"
                objProcess.StartInfo.Arguments = strArguments
                objProcess.StartInfo.UseShellExecute = False
                objProcess.StartInfo.RedirectStandardOutput = True
                objProcess.StartInfo.CreateNoWindow = True
                objProcess.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
                objProcess.Start()
                ' Waits up to ten seconds; ReadToEnd then still waits until the output ends.
                objProcess.WaitForExit(10000)
                strOutput = objProcess.StandardOutput.ReadToEnd()
                PCLASS_B001.pub.clsTTrace.TraceInformation("应用程序更新:" & strOutput)
                objProcess.Close()
                ' Success is judged only by the absence of the text 无法打开 in the output, not by an
                ' exit code.
                If Not strOutput.Contains("无法打开") Then
                    sConfig.SetConfigValue("DISK", strNewDisk)
                    PCLASS_B001.pub.clsTTrace.TraceInformation("完成新版本的解压.")
                    ' Old files are then removed through bizUpdateAppByDeleteOsdFiles, given the
                    ' old and the new folder.
                    bizUpdateAppByDeleteOsdFiles(strOldPath, strUpdatePath)
                    iReturn = 1
                Else
                    ' On failure DISK is set back to the folder currently running.
                    sConfig.SetConfigValue("DISK", strOldDisk)
                    PCLASS_B001.pub.clsTTrace.TraceInformation("解压目录有文件正在使用,从而导致解压失败.")
                    iReturn = -1
                End If
            Else
                PCLASS_B001.pub.clsTTrace.TraceInformation("CAB文件不存在，跳过解压:" & strCabFile)
                iReturn = 0
            End If
        Catch ex As Exception
            ' Errors here are logged as information, not through TraceError.
            PCLASS_B001.pub.clsTTrace.TraceInformation("CAB文件解压过程失败:" & ex.Message)
            iReturn = -1
        End Try
        Return iReturn
    End Function

End Class
