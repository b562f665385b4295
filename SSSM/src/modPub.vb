' Launches WRICH.exe from a subfolder of the startup folder and passes it the argument SSSM. Main
' gets the subfolder name from the DISK key through GetConfigValue, which reads wrich.config from
' the calling assembly's folder, or from its parent when that folder is DiskA or DiskB.
Imports System
Imports System.IO
Imports System.Diagnostics
Imports System.Timers
Imports Microsoft.Win32
Imports System.Reflection
Imports System.Configuration
Imports System.Windows.Forms

Module modPub

    Public Sub Main()
        Dim strDisk As String = GetConfigValue("DISK")
        ' A missing key, a missing file and any read error all come back as an empty string, so
        ' DiskA is used.
        If String.IsNullOrEmpty(strDisk) Then
            strDisk = "DiskA"
        End If
        Dim strexefile As String = Application.StartupPath & "\\" & strDisk & "\\WRICH.exe"
        ' After lowercasing, the "disk" test below matches folder names in any case; for example,
        ' DiskB becomes diskb.
        strexefile = strexefile.ToLower
        ' If the file is absent or the path lacks "disk", Main returns without starting anything.
        If System.IO.File.Exists(strexefile) And strexefile.Contains("disk") Then
            Dim myprocess As New Process
            myprocess.StartInfo.FileName = strexefile
            myprocess.StartInfo.Arguments = "SSSM"
            myprocess.StartInfo.UseShellExecute = False
            myprocess.StartInfo.WindowStyle = ProcessWindowStyle.Normal
            myprocess.Start()
            ' Waits at most ten seconds. Close only releases the handle, so WRICH.exe keeps
            ' running if it takes longer.
            myprocess.WaitForExit(10000)
            myprocess.Close()
            Application.Exit()
        End If
    End Sub
    Public Function GetConfigValue(ByVal strKeyName As String) As String
        Try
            Dim fileMap As New ExeConfigurationFileMap()
            Dim strDllpath As String = System.Reflection.Assembly.GetCallingAssembly.Location
            strDllpath = System.IO.Path.GetDirectoryName(strDllpath).ToLower
            ' A copy running inside the DiskA or DiskB folder reads the same wrich.config from the
            ' parent folder; other folder names are kept whole.
            If Path.GetFileName(strDllpath) = "diska" Or Path.GetFileName(strDllpath) = "diskb" Then strDllpath = Path.GetDirectoryName(strDllpath)
            fileMap.ExeConfigFilename = strDllpath + "\wrich.config"
            Dim config As System.Configuration.Configuration = ConfigurationManager.OpenMappedExeConfiguration(fileMap, ConfigurationUserLevel.None)
            ConfigurationManager.RefreshSection("AppSettings")
            ' Item returns Nothing for an absent key, which gives "".
            If Not IsNothing(config.AppSettings.Settings.Item(strKeyName)) Then
                Dim strValue As String = config.AppSettings.Settings.Item(strKeyName).Value.ToString
                Return strValue
            Else
                Return ""
            End If
        Catch ex As System.Exception
            Return "" 'default value
        End Try
    End Function

End Module
