Imports System.IO
Imports Xunit

''' <summary>garmeTix look-ups: on this host they can't reach a directory, so each reports through RetError.</summary>
Public Class GarmeTixTests

    ''' <summary>Runs a home-folder look-up in a new domain whose configuration holds the given
    ''' appSettings entries, and returns its RetError.</summary>
    Private Shared Function LookUp(ByVal settings As String) As String
        Dim config As String = Path.GetTempFileName()
        File.WriteAllText(config, "<configuration><appSettings>" & settings & "</appSettings></configuration>")
        Dim setup As New AppDomainSetup With {.ApplicationBase = Path.GetDirectoryName(GetType(GarmeTixTests).Assembly.Location), .ConfigurationFile = config}
        Dim domain As AppDomain = AppDomain.CreateDomain("garmeTix", Nothing, setup)
        Try
            domain.DoCallBack(AddressOf HomeDir)
            Return domain.GetData("RetError")
        Finally
            AppDomain.Unload(domain)
            File.Delete(config)
        End Try
    End Function

    Private Shared Sub HomeDir()
        Dim RetError As String = ""
        garmeTix.Module1.ADGetInfo(garmeTix.Module1.ADSIOperationType.GET_HOME_DIR, "DOMAIN", "user", RetError)
        AppDomain.CurrentDomain.SetData("RetError", RetError)
    End Sub

    <Fact>
    Public Sub NoAdInfoTypeSettingIsReportedNotThrown()
        Assert.Contains("ADGetInfo function", LookUp(""))
    End Sub

    <Fact>
    Public Sub FailedServiceAccountLogOnIsReported()
        Assert.Contains("LogOn", LookUp("<add key=""GET_AD_INFO_TYPE"" value=""GARMETIX_USER""/><add key=""GARMETIX_USER_NAME"" value=""DOMAIN\svc""/>"))
    End Sub
End Class
