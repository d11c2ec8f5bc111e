''' <summary>
''' Checks registration files and the software key against a local HTTP server. The server is
''' started once per test class with its own data folder, and its URL goes into RegServiceUrl before
''' any test runs. Each instance uses a new temp folder, which Dispose deletes only if a test
''' created it. The tests cover an XML round trip of a registration, HasRegistered answering True
''' only for Registered or Running, RegisterBusiness taking a BusinessID from the service, a refused
''' registration raising SaveRegtoWSException, and a hand-written key being read back but not
''' accepted.
''' </summary>
Public Class RegCommonTests
    Implements IDisposable

    Private Const Product As String = "TestProduct"
    Private ReadOnly _folder As String = Path.Combine(Path.GetTempPath(), "RegCommonTests", Guid.NewGuid().ToString("N"))

    ' The vendor's services: the stand-in server, started once, in a data folder of its own.
    Private Shared ReadOnly ServiceUrl As String = StartStandIn()

    Private Shared Function StartStandIn() As String
        ' The returned base address gets "appcore/api/" appended. The server's data lives in a
        ' separate GUID folder, away from the test folders.
        Dim url As String = StubServers.Server.Start(0, Path.Combine(Path.GetTempPath(), "RegCommonTests", "server-" & Guid.NewGuid().ToString("N"))) & "appcore/api/"
        ' Stored before any test calls the service, because the shared field initializer runs
        ' before the first instance is used.
        Global.RegCommon.My.MySettings.Default("RegServiceUrl") = url
        Return url
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The existence check is needed because some tests never write anything, so the folder may
        ' not exist.
        If Directory.Exists(_folder) Then Directory.Delete(_folder, True)
    End Sub

    Private Function NewConfig(status As RegCommon.ClientStatus) As RegConfiguration.RegistrationConfig
        ' Every field gets a non-default value, so a field dropped in the round trip would fail an
        ' assert. The "&" in the business name must survive XML escaping.
        Dim config As New RegConfiguration.RegistrationConfig With {.BusinessID = 1234, .CountryCode = "US", .FSPID = 7, .ProductName = Product, .RegStatus = status}
        config.BusRegInfo.BusinessName = "Acme & Sons"
        config.BusRegInfo.Email = "ann@acme.example"
        config.BusRegInfo.SoftwareVersion = "Pro"
        config.BusRegInfo.SoftwareYear = "2023"
        config.Addr.City = "Springfield"
        ' Required because _path is not serialized, and Write saves into that folder.
        config.SetPath(_folder)
        Return config
    End Function

    <Fact>
    Public Sub WrittenRegistrationReadsBack()
        NewConfig(RegCommon.ClientStatus.Running).Write()

        Dim read = RegConfiguration.ReadRegistrationConfigFromFile(Product, _folder)

        Assert.Equal(1234, read.BusinessID)
        Assert.Equal(RegCommon.ClientStatus.Running, read.RegStatus)
        Assert.Equal("Acme & Sons", read.BusRegInfo.BusinessName)
        Assert.Equal("Springfield", read.Addr.City)
        Assert.Equal(7, read.FSPID)
    End Sub

    <Fact>
    Public Sub HasRegisteredOnlyOnceTheRegistrationWasTaken()
        Dim version As String = Nothing, year As String = Nothing
        ' No file exists yet, so this is False.
        Assert.False(RegConfiguration.HasRegistered(Product, _folder, version, year))
        ' A saved Registering status still gives False.
        NewConfig(RegCommon.ClientStatus.Registering).Write()
        Assert.False(RegConfiguration.HasRegistered(Product, _folder, version, year))

        NewConfig(RegCommon.ClientStatus.Registered).Write()

        Assert.True(RegConfiguration.HasRegistered(Product, _folder, version, year))
        Assert.Equal("Pro", version)
        Assert.Equal("2023", year)
    End Sub

    <Fact>
    Public Sub RegisterBusinessTakesTheBusinessIdFromTheService()
        Dim config = NewConfig(RegCommon.ClientStatus.Registering)
        ' Cleared to 0, so any positive value afterwards must have come from the service.
        config.BusinessID = 0

        config.RegisterBusiness(Product)

        Assert.True(config.BusinessID > 0)
    End Sub

    <Fact>
    Public Sub RegisterBusinessRefusedRaisesSaveRegtoWSException()
        Dim config = NewConfig(RegCommon.ClientStatus.Registering)
        ' With an empty Email, the service refuses the registration. The failure must come through
        ' as SaveRegtoWSException, not some other exception type.
        config.BusRegInfo.Email = ""

        Assert.Throws(Of RegCommon.SaveRegtoWSException)(Sub() config.RegisterBusiness(Product))
    End Sub

    <Fact>
    Public Sub HandWrittenKeyFileIsNotValid()
        Directory.CreateDirectory(_folder)
        ' The key has four dash-separated parts and passes the local format check, so the False
        ' below is the service's answer.
        File.WriteAllText(Path.Combine(_folder, Product & ".key"), "ABCD-EFGH-IJKL-MNOP")

        Dim key As New SoftwareKey(Product, _folder, True)

        Assert.Equal("ABCD-EFGH-IJKL-MNOP", key.SoftwareKey)
        Assert.False(key.IsValidSoftwareKey(Product))
    End Sub

End Class
