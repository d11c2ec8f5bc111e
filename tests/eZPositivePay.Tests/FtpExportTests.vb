''' <summary>
''' File servers on 127.0.0.1 for the tests of one class: vsftpd (FTP and FTPS) and OpenSSH (SFTP),
''' started on free ports by tests/ftp-servers.sh (as root), with the login pptest / pptest-pw and
''' the upload folder Folder/root/upload.
''' </summary>
Public Class FtpServers
    Implements IDisposable

    ''' <summary>
    ''' Unique per fixture through the GUID; the script keeps the servers' files here, including
    ''' root/upload and ftps.crt, and Dispose deletes it after stopping the servers.
    ''' </summary>
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "ezpp-ftp-" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' Keyed by the environment variable names the script reads; it must be filled before Run,
    ''' which passes every entry to the script.
    ''' </summary>
    Public ReadOnly Ports As New Dictionary(Of String, Integer)

    Public Sub New()
        ' Binding to port 0 lets the system choose a free port, and all three listeners stay open
        ' together so the three ports are different.
        Dim listeners = {"FTP_PORT", "FTPS_IMPLICIT_PORT", "SFTP_PORT"}.ToDictionary(Function(name) name, Function(name) New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0))
        For Each pair In listeners
            pair.Value.Start()
            Ports(pair.Key) = CType(pair.Value.LocalEndpoint, Net.IPEndPoint).Port
        Next
        ' The listeners are closed before the script starts so the servers can bind the same
        ' ports.
        For Each listener In listeners.Values : listener.Stop() : Next
        ' Start must come after the ports are filled, because Run copies Ports into the script's
        ' environment.
        Run("start")
    End Sub

    Private Sub Run(command As String)
        Dim dir As String = AppContext.BaseDirectory
        ' Each step drops the last directory from the path, so the search climbs from the build
        ' output until it reaches the folder that holds tests/ftp-servers.sh.
        Do Until File.Exists(Path.Combine(dir, "tests", "ftp-servers.sh"))
            dir = Path.GetDirectoryName(dir.TrimEnd(Path.DirectorySeparatorChar))
        Loop
        ' The script path and Folder are quoted so that paths with spaces stay single arguments;
        ' only standard error is redirected, for the failure message.
        Dim start As New Diagnostics.ProcessStartInfo("bash", $"""{Path.Combine(dir, "tests", "ftp-servers.sh")}"" {command} ""{Folder}""") With {.UseShellExecute = False, .RedirectStandardError = True}
        For Each pair In Ports : start.EnvironmentVariables(pair.Key) = pair.Value.ToString() : Next
        Using script = Diagnostics.Process.Start(start)
            ' Standard error is read to the end before WaitForExit, so a full pipe cannot leave
            ' the script blocked while the test waits for it.
            Dim errors As String = script.StandardError.ReadToEnd()
            script.WaitForExit()
            ' A non-zero exit throws with the script's error text, so a failed start fails the
            ' fixture and with it every test of the class.
            If script.ExitCode <> 0 Then Throw New InvalidOperationException($"ftp-servers.sh {command} failed: {errors}")
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The servers are stopped before their folder is deleted.
        Run("stop")
        Directory.Delete(Folder, True)
    End Sub
End Class

''' <summary>
''' The review's export of an account whose endpoint is an FTP server (vsftpd on this machine), as the
''' unattended run does it with the endpoint's stored login.
''' </summary>
<Collection("program state")>
Public Class FtpExportTests
    Implements IClassFixture(Of FtpServers), IDisposable

    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test gets its own data folder, and Dispose
    ''' deletes it.
    ''' </summary>
    Private ReadOnly _folder As String = Path.Combine(Path.GetTempPath(), "ezpp-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly _upload As String
    Private ReadOnly _endpoint As EndPointSetting
    Private ReadOnly _servers As FtpServers

    Public Sub New(servers As FtpServers)
        _servers = servers
        ' FtpUploadFolder "upload" is relative to the login's root, which the server keeps at
        ' Folder/root, so uploads land here.
        _upload = Path.Combine(servers.Folder, "root", "upload")
        ' Setup registers this same object as the endpoint in the settings, so a later change to
        ' it, such as the wrong password, reaches the export.
        _endpoint = New EndPointSetting With {.EndPointName = "Bank", .ExportType = "FTP", .FtpUploadServer = $"127.0.0.1:{servers.Ports("FTP_PORT")}",
                                              .FtpUploadFolder = "upload", .FtpId = "pptest", .FtpPwd = "pptest-pw"}
        Setup(_folder, _endpoint)
        ' One bank account, Checking, with one issued check: 1002 for 82.45.
        WriteCompany(_folder, "<AccountRet><FullName>Checking</FullName><AccountType>Bank</AccountType></AccountRet>" &
                     Check("1A", "2026-02-02", "1002", "Checking", "Bayside", "82.45"))
        Dim prefs As New CommonTables.PositivePayPreferencesDataTable
        ' The last argument ties the account to the endpoint by its EndPointName "Bank"; the
        ' prefix makes its files PP-Operating.*.csv.
        AddAccount(prefs, "Operating", "111", "CSV", "Checking", "Made.xml", "Bank")
        prefs.WriteXml(Path.Combine(_folder, PPImportUIProcess.PreferencesFileName))
    End Sub

    <Fact>
    Public Sub ExportUploadsTheAccountsFileToTheEndpointsFolderOnTheServer()
        RunUnattended(AddressOf PPImportUIProcess.ProcessUnattended)

        ' Single fails unless exactly one file matches, whatever the part between the prefix and
        ' the extension is.
        Dim uploaded = Directory.GetFiles(_upload, "PP-Operating.*.csv").Single()
        Assert.Contains("1002", File.ReadAllText(uploaded))
        ' After a successful upload, the store of exported checks holds exactly check 1002.
        Assert.Equal({"1002"}, StoredChecks(_folder).Select(Function(r) r.CheckNumber).ToArray())
    End Sub

    <Fact>
    Public Sub RefusedLoginIsTheAccountsErrorAndItsChecksAreNotRecordedAsExported()
        ' Changing the password after Setup works because the settings hold this same endpoint
        ' object.
        _endpoint.FtpPwd = "wrong"
        ' This listing is taken before the run and compared after it, to show that nothing new was
        ' uploaded.
        Dim before = Directory.GetFiles(_upload)

        RunUnattended(AddressOf PPImportUIProcess.ProcessUnattended)

        Assert.Equal(before, Directory.GetFiles(_upload))
        ' The failure does not throw; it is reported in the last audit log entry, with the
        ' server's own reply included.
        Dim shown As String = PPImportUIProcess.AuditLog.Last().Details
        Assert.Contains("Error exporting transactions for account:Operating. Error:Failed to upload file PP-Operating.", shown)
        Assert.Contains("Login incorrect", shown)
        ' No check is recorded as exported when the upload fails, so the next run offers check
        ' 1002 again.
        Assert.Empty(StoredChecks(_folder))
    End Sub

    <Fact>
    Public Sub LoginDialogShowsWhyALoginFailedAndLogsInOnTheNextTry()
        ' Show makes the form and its buttons visible, which PerformClick needs before it raises
        ' Click.
        Using login As New dlgFtpLogin("FTP", _endpoint)
            login.Show()
            login.txtPwd.Text = "wrong"
            login.btnOK.PerformClick()
            Assert.Contains("Login incorrect", login.lblError.Text)
            ' DialogResult stays None after a refused login, so the dialog stays open for another
            ' try.
            Assert.Equal(Windows.Forms.DialogResult.None, login.DialogResult)

            login.txtPwd.Text = "pptest-pw"
            login.btnOK.PerformClick()
            Assert.Equal(Windows.Forms.DialogResult.OK, login.DialogResult)
            ' The session opened by the successful login is closed before the dialog is disposed.
            login.FTPSession.Disconnect()
        End Using
    End Sub

    <Fact>
    Public Sub FtpsServersCertificateIsAcceptedOnlyOnceTheUserTrustsIt()
        Using login As New dlgFtpLogin("FTPS", _endpoint)
            ' The first connection is made while the server's certificate is not trusted, and it
            ' must fail with a message naming the certificate's host.
            Dim refused = Assert.ThrowsAny(Of Exception)(Sub() login.ConnectToFTP("pptest", "pptest-pw", _endpoint))
            Assert.Contains("certificate of 127.0.0.1", refused.Message)

            ' The script writes the FTPS server's certificate into the fixture folder.
            Dim certificate As New X509Certificate2(Path.Combine(_servers.Folder, "ftps.crt"))
            Using roots As New X509Store(StoreName.Root, StoreLocation.CurrentUser)
                roots.Open(OpenFlags.ReadWrite)
                roots.Add(certificate)
                Try
                    login.ConnectToFTP("pptest", "pptest-pw", _endpoint)
                    login.FTPSession.Disconnect()
                Finally
                    ' Finally removes the certificate even when the trusted connection fails, so
                    ' the trust does not carry over to later tests.
                    roots.Remove(certificate)
                End Try
            End Using
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Deletes this test's data folder.
        Directory.Delete(_folder, True)
    End Sub
End Class
