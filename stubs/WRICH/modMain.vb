' Stand-in for WRICH.exe, the main program that the launcher SSSM starts from the disk folder
' (diska/wrich.exe). The real program is not part of this code; this one only prints the
' arguments it was started with, e.g. "WRICH started: SSSM".
Module modMain
    Sub Main(ByVal args() As String)
        System.Console.WriteLine("WRICH started: " & String.Join(" ", args))
    End Sub
End Module
