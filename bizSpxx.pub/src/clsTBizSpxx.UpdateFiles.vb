' Two startup routines keep the program folder in shape, and each traces any exception and returns
' -1. bizUpdateAppByCopyReportFiles makes sure the report viewer assemblies are in the caller's
' folder. When they are missing, it copies them in from the sibling disk folder or from the system
' folder. bizUpdateAppByDeleteOsdFiles clears .OSD files from an update folder and a run folder,
' creating either folder if it is absent, and returns how many files it removed.
Imports PCLASS_B001.pub.Tools
Imports PCLASS_B001.pub

Partial Public Class clsTBizSpxx
#Region "程序集远程备份更新"
    ''' <summary>
    '''  启动程序时执行
    ''' </summary>
    ''' <returns>-1:失败;0:当前目录不存在报表文件;>0:备份 报表组件的数量</returns>
    ''' <remarks></remarks>
    Public Function bizUpdateAppByCopyReportFiles() As Integer
        Const strFindFilter As String = "Microsoft.ReportViewer.*"
        Dim strLocalRunPath, strLocalBakPath As String
        Try
            ' GetCallingAssembly gives the assembly that called this method, so the run folder is
            ' the caller's folder, not necessarily this library's.
            strLocalRunPath = System.Reflection.Assembly.GetCallingAssembly.Location
            ' Lower-casing lets the checks below match diska or diskb whatever the folder's case;
            ' for example, ...\DiskA becomes ...\diska, so the backup folder is ...\diskb.
            strLocalRunPath = System.IO.Path.GetDirectoryName(strLocalRunPath).ToLower
            ' The backup folder is the other disk folder beside the run folder.
            If IO.Path.GetFileName(strLocalRunPath) = "diska" Then
                strLocalBakPath = IO.Path.Combine(IO.Path.GetDirectoryName(strLocalRunPath), "diskb")
            ElseIf IO.Path.GetFileName(strLocalRunPath) = "diskb" Then
                strLocalBakPath = IO.Path.Combine(IO.Path.GetDirectoryName(strLocalRunPath), "diska")
            Else
                ' Fixed fallback used only when the run folder is neither disk folder.
                strLocalBakPath = "C:\Program Files\EvleTec\DiskA"
            End If

            clsTTrace.TraceInformation("开始查找报表程序集" & strFindFilter)
            ' Only the top folder is searched, and the pattern matches any file name that starts
            ' with Microsoft.ReportViewer.
            Dim lstFiles() As String = IO.Directory.GetFiles(strLocalRunPath, strFindFilter)
            ' If the run folder already holds any match, nothing is copied and the method returns
            ' 1, whatever the number of matches.
            If lstFiles.Length < 1 Then
                ' A backup folder that does not exist is skipped, and the system folder is tried.
                If IO.Directory.Exists(strLocalBakPath) Then lstFiles = IO.Directory.GetFiles(strLocalBakPath, strFindFilter)
                ' The list is still empty here either when the backup folder had no match or when
                ' it did not exist, because lstFiles then still holds the empty run-folder result.
                If lstFiles.Length < 1 Then
                    Dim windowsDir As String = Environment.SystemDirectory
                    lstFiles = IO.Directory.GetFiles(windowsDir, strFindFilter)
                End If
                If lstFiles.Length > 0 Then
                    Dim strFilename, strDestPathFile As String
                    For Each strFilename In lstFiles
                        clsTTrace.TraceInformation("已找到报表程序集:" & strFilename)
                        strDestPathFile = strLocalRunPath & "\" & System.IO.Path.GetFileName(strFilename)
                        ' Overwrite is on, so a same-named file in the run folder is replaced; a
                        ' failure jumps to the Catch, and files copied before it stay in place.
                        System.IO.File.Copy(strFilename, strDestPathFile, True)
                        clsTTrace.TraceInformation("完成报表程序集复制:" & strDestPathFile)
                    Next
                    Return lstFiles.Length
                Else
                    clsTTrace.TraceInformation("未搜索到报表程序集.") : Return 0
                End If
            Else : Return 1
            End If
        Catch ex As Exception
            clsTTrace.TraceError(ex) : Return -1
        End Try
    End Function

#End Region

#Region "程序集远程更新"
    ''' <summary>
    '''  启动程序时，在出Updater.exe拷贝完更新文件之后，要删除osd文件
    ''' </summary>
    ''' <param name="strLocalRunPath">运行程序路径</param>
    ''' <param name="strLocalUpdPath">更新程序路径</param>
    ''' <returns>-1:失败；删除OSD文件的数目</returns>
    ''' <remarks></remarks>
    Public Function bizUpdateAppByDeleteOsdFiles(ByVal strLocalRunPath As String, ByVal strLocalUpdPath As String) As Integer
        Dim lstRunOsd() As String, lstUpdOsd() As String
        Try
            ' Creating both folders first means GetFiles never fails for a missing folder; the
            ' update folder is cleared before the run folder.
            If Not IO.Directory.Exists(strLocalUpdPath) Then IO.Directory.CreateDirectory(strLocalUpdPath)
            If Not IO.Directory.Exists(strLocalRunPath) Then IO.Directory.CreateDirectory(strLocalRunPath)
            lstUpdOsd = IO.Directory.GetFiles(strLocalUpdPath, "*.OSD")
            Dim strOsdFile As String
            For Each strOsdFile In lstUpdOsd
                System.IO.File.Delete(strOsdFile)
                clsTTrace.TraceInformation("删除OSD文件:" & strOsdFile)
            Next
            lstRunOsd = IO.Directory.GetFiles(strLocalRunPath, "*.OSD")
            For Each strOsdFile In lstRunOsd
                System.IO.File.Delete(strOsdFile)
                clsTTrace.TraceInformation("删除OSD文件:" & strOsdFile)
            Next
            ' Any failed delete throws, so a returned count means every file found was deleted.
            Return lstUpdOsd.Length + lstRunOsd.Length
        Catch ex As Exception
            clsTTrace.TraceError(ex) : Return -1
        End Try
    End Function
#End Region

End Class
