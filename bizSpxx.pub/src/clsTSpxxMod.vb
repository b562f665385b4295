' Holds one instance each of the product and parameter library objects, plus an LED display
' object, all created when the module is built. InitLib wires them up: the local objects get the
' database type and data object, the global ones get the user's registration object, and the FTP
' setup runs last.
Imports PCLASS_B001.pub.Tools
Imports PCLASS_B001.pub
Imports libSpxx
Imports libGSpxx

Public Class clsTSpxxMod

    Public sSpxx As New libSpxx.clsTSpxx
    Public sGSpxx As New libGSpxx.clsTGSpxx

    Public sCsb As New libSpxx.clsTCsb
    Public sGCsb As New libGSpxx.clsTGCsb

    Public sLedShow As New libSpxx.clsTLED

    ''' <summary>
    ''' The FTP account is read from wrich.config (keys FtpUser and FtpPassword), not kept in the library.
    ''' </summary>
    Sub InitSrv()
        Dim sFtp As New clsTFtp
        Dim sConfig As New clsTConfig
        sFtp.Init("www.vendor.example", "/ftpuser/web/down/", sConfig.GetConfigValue("FtpUser"), sConfig.GetConfigValue("FtpPassword"), 21)
    End Sub
    Public Sub InitLib(ByVal DbTypeIn As EnumDbType, ByVal DataMeIn As Object, ByVal sUserModIn As clsTUserMod)
        sCsb.init(DbTypeIn, DataMeIn, sUserModIn.sVVUser)
        sSpxx.initSpxx(DbTypeIn, DataMeIn)

        sGSpxx.initGSpxx(sUserModIn.sVVUser)
        sGCsb.init(sUserModIn.sVVUser)

        InitSrv()
    End Sub


End Class
