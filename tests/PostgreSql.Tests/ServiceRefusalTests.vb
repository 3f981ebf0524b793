' The service rewrites Config\Settings.xml (ServiceTestHost), so nothing here runs in parallel.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class ServiceRefusalTests
    ' Run by use: the service configured for PostgreSQL without a licence (demo mode) refuses its
    ' routes with 503 INCOMPATIBLE_DATA_PROVIDER and gives the reason in the version status.
    <Fact>
    Public Async Function D2_ServiceRefusesPostgreSqlInDemoMode() As Task
        Dim connectionString = AdministrationManager.GetSettingValue("DataProvider", "PostgreSqlConnectionString")
        Using host As New ServiceTestHost(9501)
            host.SetSetting("DataProvider", "ProviderType", "postgresql")
            host.SetSetting("DataProvider", "PostgreSqlConnectionString", connectionString)
            host.Start()
            Using http = host.Client()
                For Each route In {"requests", "administration/menus"}
                    Dim refused = Await http.GetAsync(route)
                    Assert.Equal(503, CInt(refused.StatusCode))
                    Assert.Equal("INCOMPATIBLE_DATA_PROVIDER", JObject.Parse(Await refused.Content.ReadAsStringAsync())("error").ToString())
                Next
                Dim status = JObject.Parse(Await http.GetStringAsync("administration/version/status"))
                Assert.Equal("postgresql", status("configuredProvider").ToString())
                Assert.False(CBool(status("configurationValid")))
                Assert.Equal("INCOMPATIBLE_DATA_PROVIDER", status("configurationErrorCode").ToString())
                Assert.Equal("Demo mode only supports the XML data provider. Install a valid license before using SQL or PostgreSQL.",
                             status("configurationErrorMessage").ToString())
            End Using
        End Using
    End Function
End Class
