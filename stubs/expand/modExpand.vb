' Stand-in for Windows' expand.exe, handing on to Debian's cabextract. bizUpdateAppByCAB starts
'     expand.exe "<cab file>" -f:* "<folder>"
' and this runs  cabextract -d "<folder>" "<cab file>"  (options such as -F:* are dropped: cabextract
' extracts every file; backslashes become slashes, as cabextract is a native program). It prints
' cabextract's output and, when cabextract fails, a line with 无法打开, the text the caller checks.
Module modExpand
    Function Main(ByVal args() As String) As Integer
        Dim lstPaths As New System.Collections.Generic.List(Of String)
        For Each strArg As String In args
            If Not strArg.StartsWith("-") Then lstPaths.Add(strArg.Replace("\", "/"))
        Next
        Dim iReturn As Integer = -1
        Try
            Dim objProcess As New System.Diagnostics.Process
            objProcess.StartInfo.FileName = "cabextract"
            objProcess.StartInfo.Arguments = "-d """ & lstPaths(1) & """ """ & lstPaths(0) & """"
            objProcess.StartInfo.UseShellExecute = False
            objProcess.StartInfo.RedirectStandardOutput = True
            objProcess.StartInfo.RedirectStandardError = True
            objProcess.Start()
            Dim tskError = objProcess.StandardError.ReadToEndAsync()
            System.Console.Write(objProcess.StandardOutput.ReadToEnd())
            objProcess.WaitForExit()
            System.Console.Write(tskError.Result)
            iReturn = objProcess.ExitCode
        Catch ex As System.Exception
            System.Console.WriteLine(ex.Message)
        End Try
        If iReturn <> 0 Then System.Console.WriteLine("无法打开 " & String.Join(" ", args))
        Return iReturn
    End Function
End Module
