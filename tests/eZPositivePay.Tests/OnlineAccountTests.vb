Imports System.Collections.Specialized
Imports System.Net
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Threading.Tasks
Imports QuickBooksOnline

''' <summary>
''' An account of an online company, loaded as the demo does against the online accounting stand-in
''' (started in this process); the user's browser is answered by HTTP, pressing Connect.
''' </summary>
<Collection("program state")>
Public Class OnlineAccountTests
    Implements IDisposable

    ''' <summary>
    ''' A new GUID folder for each test instance holds the data file, the company files, the
    ''' preferences and the stored token.
    ''' </summary>
    Private ReadOnly _folder As String = Path.Combine(Path.GetTempPath(), "ezpp-" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' Counts the browser visits; Browse runs on a pool thread, so it is raised with Interlocked.
    ''' </summary>
    Private _signIns As Integer

    Public Sub New()
        Setup(_folder)
        ' The data file is copied into the folder that the server is then started on.
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", StubServers.QboService.DataFile), Path.Combine(_folder, StubServers.QboService.DataFile))
        ' The returned base address is the root of every provider address set below.
        Dim server As String = StubServers.Server.Start(0, _folder)
        AcctingBaseClass.AcctSoftBaseClass.UseProvidedKeys = True
        QBOProviderOAuth2.ProvidedClientId = "standin-client-id"
        QBOProviderOAuth2.ProvidedClientSecret = "standin-client-secret"
        QBOProviderOAuth2.ProvidedDiscoveryUri = server & ".well-known/openid_configuration/"
        QBOProviderOAuth2.ProvidedBaseURL = server
        QBOProviderOAuth2.ProvideOAuthSite = server & "OAuth2-MC/OAuth2Init"
        ' Opening the browser is replaced by Browse on another thread, so signing in does not
        ' block the loading that waits for it.
        QBOProviderOAuth2.OpenBrowser = Sub(url) Task.Run(Sub() Browse(url))
        ' Tokens are stored in the test's folder, so the second load finds the token from the
        ' first, and Dispose removes it.
        AcctingBaseClass.AcctSoftBaseClass.TokenLocation = _folder

        Dim companies As New CommonTables.CompanyFilesDataTable
        companies.Rows.Add(Nothing, "HarbourToolsOnline", "Harbour Tools", "", PPImportUIProcess.OnlineEdition, "2024", "US")
        companies.WriteXml(Path.Combine(_folder, PPImportUIProcess.CompanyFilesFileName))
        Dim prefs As New CommonTables.PositivePayPreferencesDataTable
        AddAccount(prefs, "Operating", "111", "CSV", "Checking", "HarbourToolsOnline")
        prefs(0)("StartDate") = "2024-01-01"
        prefs.WriteXml(Path.Combine(_folder, PPImportUIProcess.PreferencesFileName))
    End Sub

    Private Sub Browse(url As String)
        Interlocked.Increment(_signIns)
        Using web As New WebClient()
            ' The sign-in page is fetched, its hidden fields are copied, approve=1 is added, and
            ' everything is posted to the form's action, as pressing Connect would do.
            Dim page As String = web.DownloadString(url)
            Dim form As New NameValueCollection From {{"approve", "1"}}
            ' The pattern expects the attributes in this order, with double quotes; values are
            ' HTML-decoded before they are posted back.
            For Each m As Match In Regex.Matches(page, "<input type=""hidden"" name=""([^""]+)"" value=""([^""]*)"">")
                form(m.Groups(1).Value) = WebUtility.HtmlDecode(m.Groups(2).Value)
            Next
            web.UploadValues(Regex.Match(page, "<form[^>]*action=""([^""]+)""").Groups(1).Value, form)
        End Using
    End Sub

    <Fact>
    Public Sub SignsInOnceAndTheNextLoadUsesTheStoredToken()
        ' Both loads must give the same six transactions; only the first may need a sign-in.
        For Each load In {1, 2}
            Assert.True(PPImportUIProcess.LoadAccounts(False))
            Assert.Equal({"1001 Check Issued 75.20", "1002 Check Voided 0.00", "1003 Check Issued 150.00", "1004 Check Issued 88.00", "1010 Check Issued 1200.00", "1011 Check Voided 0.00"},
                         PPImportUIProcess.AcctTransactions.OrderBy(Function(r) r.RefNo).Select(Function(r) $"{r.RefNo} {r.Status} {r.Amount:0.00}").ToArray())
        Next
        ' One visit in all shows that the second load used the stored token instead of signing in
        ' again.
        Assert.Equal(1, _signIns)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(_folder, True)
    End Sub
End Class
