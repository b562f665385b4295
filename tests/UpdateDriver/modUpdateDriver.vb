''' <summary>
''' Test driver for the self-update tests (tests/JobsUpdateTests.vb), run from &lt;root&gt;/diska of a start layout with
''' the working folder &lt;root&gt;, as the main program runs the library: it starts the business
''' layer, runs the background sync's first round (VV server check, report assemblies), then the
''' self-update check the background thread runs a minute after the start, and prints its result.
''' </summary>
Module modUpdateDriver
    Sub Main()
        Dim sBiz As New clsTBizSpxx(EnumDbType.DbTypeAccess)
        sBiz.IsTesting = True
        sBiz.bizBackDealData(0)
        Console.WriteLine("bizDownUpdateByCAB: " & sBiz.bizDownUpdateByCAB().iReturn)
    End Sub
End Module
