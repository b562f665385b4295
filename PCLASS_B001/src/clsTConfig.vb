Imports System.Configuration

Namespace pub

    ''' <summary>
    ''' wrich.config: the same file the launcher SSSM reads. The folder of this dll, lower-cased;
    ''' a copy in the folder DiskA or DiskB uses the file in the folder above.
    ''' </summary>
    Public Class clsTConfig
        ''' <summary>
        ''' Shared, so every instance serialises its reads and writes of the one config file.
        ''' </summary>
        Private Shared ReadOnly mLock As New Object

        Private Function OpenConfig() As Configuration
            Dim fileMap As New ExeConfigurationFileMap()
            ' Lower-cased so the folder-name test below matches DiskA and DiskB in any case.
            Dim strPath As String = Path.GetDirectoryName(GetType(clsTConfig).Assembly.Location).ToLower
            ' Example: a dll in <root>\DiskA reads <root>\wrich.config; a dll in any other folder
            ' reads wrich.config beside itself.
            If Path.GetFileName(strPath) = "diska" Or Path.GetFileName(strPath) = "diskb" Then strPath = Path.GetDirectoryName(strPath)
            fileMap.ExeConfigFilename = strPath & "\wrich.config"
            ' The file is opened fresh on every call, so a value saved by another process is seen
            ' on the next read.
            Return ConfigurationManager.OpenMappedExeConfiguration(fileMap, ConfigurationUserLevel.None)
        End Function

        '没有该键时返回""
        Public Function GetConfigValue(ByVal strKey As String) As String
            Try
                SyncLock mLock
                    Dim setting As KeyValueConfigurationElement = OpenConfig().AppSettings.Settings.Item(strKey)
                    If setting Is Nothing OrElse setting.Value Is Nothing Then Return ""
                    Return setting.Value
                End SyncLock
            Catch ex As Exception
                clsTTrace.TraceError(ex)
                Return ""
            End Try
        End Function

        '没有该键时新建, 立即保存
        Public Sub SetConfigValue(ByVal strKey As String, ByVal strValue As String)
            Try
                SyncLock mLock
                    Dim config As Configuration = OpenConfig()
                    If config.AppSettings.Settings.Item(strKey) Is Nothing Then
                        config.AppSettings.Settings.Add(strKey, strValue)
                    Else
                        config.AppSettings.Settings.Item(strKey).Value = strValue
                    End If
                    ' Modified mode writes the changed settings back at once.
                    config.Save(ConfigurationSaveMode.Modified)
                End SyncLock
            Catch ex As Exception
                clsTTrace.TraceError(ex)
            End Try
        End Sub
    End Class

End Namespace
