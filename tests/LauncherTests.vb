Imports PCLASS_B001.pub

'SSSM.exe starts <DISK>\wrich.exe with the argument SSSM; clsTConfig writes the wrich.config it reads
Public Class LauncherTests

    <Fact>
    Public Sub StartsWrichFromDiskA()
        ' A fresh layout's config names DiskA, where wrich.exe is present.
        Dim strRoot As String = NewLayout()
        Assert.Contains("WRICH started: SSSM", RunSssm(strRoot))
    End Sub

    <Fact>
    Public Sub DiskWithoutWrichStartsNothing()
        Dim strRoot As String = NewLayout()
        Directory.CreateDirectory(Path.Combine(strRoot, "diskb"))
        ' Replacing DiskA with DiskB everywhere in the config points the launcher at diskb, which
        ' exists but has no wrich.exe.
        File.WriteAllText(Path.Combine(strRoot, "wrich.config"), File.ReadAllText(Path.Combine(strRoot, "wrich.config")).Replace("DiskA", "DiskB"))
        Assert.DoesNotContain("WRICH started", RunSssm(strRoot))
    End Sub

    <Fact>
    Public Sub ConfigAgreesWithLauncher()
        Dim sConfig As New clsTConfig
        ' A key that isn't in the config reads as an empty string.
        Assert.Equal("", sConfig.GetConfigValue("NoSuchKey"))
        Directory.CreateDirectory(Path.Combine(BinDir, "diskb"))
        ' Overwrite is on, so running the test again over the same bin folder still works.
        File.Copy(Path.Combine(BinDir, "WRICH.exe"), Path.Combine(BinDir, "diskb", "wrich.exe"), True)
        sConfig.SetConfigValue("DISK", "DiskB")
        Assert.Equal("DiskB", sConfig.GetConfigValue("DISK"))
        Assert.Contains("WRICH started: SSSM", RunSssm(BinDir))
    End Sub
End Class
