''' <summary>
''' The program's work after start-up. SelectProcessExport loads the checks of every account in the
''' account preferences from its accounting software and opens the review; ProcessUnattended does the
''' same with no window and exports what the review checks by default. The module also keeps the
''' exported-checks store and the export audit log, and opens the vendor's pages.
''' Files, all in the shared data folder (GApplicationSettings.SharedDataPath):
''' PositivePayPreferences.xml (the accounts), CompanyFiles.xml (the company files they read),
''' ExportedChecks.xml (the exported-checks store of the demo) or eExportedChecks.xml (encrypted with
''' the software key). A relative company file name is taken from the same folder.
''' </summary>
Public Module PPImportUIProcess

    Public Const PreferencesFileName As String = "PositivePayPreferences.xml"
    Public Const CompanyFilesFileName As String = "CompanyFiles.xml"
    Public Const OnlineEdition As String = "QuickBooks Online Edition"

    Public BankAcctList As CommonTables.AccountsDataTable
    Public Vendors As CommonTables.VendorsDataTable
    Public AccountPreferences As New CommonTables.PositivePayPreferencesDataTable
    Public AcctTransactions As New CommonTables.BankTransactionsDataTable
    Public ExportedChecks As New PostivePayData.IsssedChecksDataTable
    Public ExportedChecksLocation As String
    Public eExportedChecksLocation As String
    Public AuditLog As New PostivePayData.AuditLogDataTable
    Public GStartDate As Date
    Public GEndDate As Date
    ' Checks to export when the review opens: voided (GMatchNbr) and issued (GTransactionNbr).
    Public GMatchNbr As Integer
    Public GTransactionNbr As Integer
    ' Checked for export in the review, counted by the review itself.
    Public GVoidNumber As Integer
    Public GIssuedNumber As Integer

    Private ReadOnly SessionId As String = Guid.NewGuid().ToString()

    ''' <summary>
    ''' Loads the checks and shows the review until the user leaves it; "Create New Export" hides the
    ''' review, and the checks are then loaded again for a new one.
    ''' </summary>
    Public Sub SelectProcessExport()
        Logger.log.Debug("Enter SelectProcessExport")
        Do
            If Not LoadAccounts(True) Then Exit Do
            Dim closed As Boolean = False
            Using review As New fmPositivePayReview()
                ' Closing the review (Exit, the close box) ends here; "Create New Export" only hides it (Mono
                ' raises FormClosing for a hidden dialog too, once it is no longer visible).
                AddHandler review.FormClosing, Sub(sender, e) closed = Not e.Cancel AndAlso review.Visible
                review.InitializeData()
                review.ShowDialog()
            End Using
            If closed Then Exit Do
        Loop
        Logger.log.Debug("Exit SelectProcessExport")
    End Sub

    ''' <summary>
    ''' The review's work with no window: the checks of every account are loaded and those the review
    ''' checks by default (issued and voided checks not yet exported) are exported.
    ''' </summary>
    Public Sub ProcessUnattended()
        Logger.log.Info("Unattended export started.")
        If LoadAccounts(False) Then
            Using review As New fmPositivePayReview()
                review.InitializeData()
                review.btnExport_Click(review.btnExport, EventArgs.Empty)
            End Using
        End If
        CloseApplication()
    End Sub

    ''' <summary>
    ''' Reads the preferences, the company files and the exported-checks store, then the checks of each
    ''' account into AcctTransactions. Interactive, dlgProcessingAccounts shows each account's progress,
    ''' a missing company file is asked for with fmAddModQBFile and a failed connection is shown with
    ''' webviewQBError. False when no account is set up.
    ''' </summary>
    Friend Function LoadAccounts(interactive As Boolean) As Boolean
        Dim folder As String = StartUp.GApplicationSettings.SharedDataPath
        IO.Directory.CreateDirectory(folder)
        AccountPreferences = New CommonTables.PositivePayPreferencesDataTable
        ReadTable(AccountPreferences, IO.Path.Combine(folder, PreferencesFileName))
        StartUp.GQBCompaniesFile = New CommonTables.CompanyFilesDataTable
        ReadTable(StartUp.GQBCompaniesFile, IO.Path.Combine(folder, CompanyFilesFileName))
        LoadExportedChecks(folder)

        If AccountPreferences.Count = 0 Then
            Logger.log.Info(My.Resources.WarnForNoAccount)
            If interactive Then MsgBox(My.Resources.WarnForNoAccount, MsgBoxStyle.Information, AppConfig.GPPImpConfig.ServiceName)
            Return False
        End If

        AcctTransactions = New CommonTables.BankTransactionsDataTable
        GEndDate = Date.Today
        GStartDate = GEndDate
        Dim statuses As New List(Of ProcessingStatus)
        For Each pref As CommonTables.PositivePayPreferencesRow In AccountPreferences
            Dim company As DataRow = FindCompanyFile(pref)
            statuses.Add(New ProcessingStatus(pref.Name, If(company Is Nothing, pref.CompanyName, company("CompanyName").ToString()), "Waiting"))
        Next
        Dim progress As dlgProcessingAccounts = Nothing
        If interactive Then
            progress = New dlgProcessingAccounts(statuses, "Loading checks from the accounting software...")
            progress.Show()
            Application.DoEvents()
        End If

        Dim failed As Boolean = False
        For i As Integer = 0 To AccountPreferences.Count - 1
            Dim pref As CommonTables.PositivePayPreferencesRow = AccountPreferences(i)
            Try
                statuses(i).Status = "Connecting"
                If progress IsNot Nothing Then progress.RefreshGrid() : Application.DoEvents()
                statuses(i).Status = $"{LoadAccountChecks(pref, interactive)} checks loaded"
            Catch ex As Exception
                Logger.log.Error($"Checks of account {pref.Name} not loaded.", ex)
                statuses(i).Status = "Not loaded: " & ex.Message
                failed = True
            End Try
            If progress IsNot Nothing Then progress.RefreshGrid() : Application.DoEvents()
        Next

        GMatchNbr = AcctTransactions.Select("Status = 'Check Voided'").Length
        GTransactionNbr = AcctTransactions.Select("Status = 'Check Issued'").Length
        If progress IsNot Nothing Then
            progress.Dispose()
            ' A failure stays on screen until the user closes the list.
            If failed Then
                Using done As New dlgProcessingAccounts(statuses, "")
                    done.EnableCloseBtn("Some accounts' checks were not loaded.")
                    done.ShowDialog()
                End Using
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Adds the account's issued and voided checks (checks and bill payment checks) from its start
    ''' date to today to AcctTransactions, with what the review reads; returns how many.
    ''' </summary>
    Private Function LoadAccountChecks(pref As CommonTables.PositivePayPreferencesRow, interactive As Boolean) As Integer
        Dim company As DataRow = FindCompanyFile(pref)
        If company Is Nothing AndAlso interactive Then company = AskCompanyFile(pref)
        If company Is Nothing Then
            Throw New InvalidDataException($"The company file '{pref("CompanyFile")}' is not in {CompanyFilesFileName}.")
        End If
        Dim startDate As Date = #1/1/2010#
        Date.TryParseExact(pref("StartDate").ToString(), "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, startDate)
        If startDate < GStartDate Then GStartDate = startDate

        Dim provider As AcctingBaseClass.AcctSoftBaseClass = OpenProvider(pref, company, interactive)
        Dim first As Integer = AcctTransactions.Count
        Try
            Dim account As String = pref("QBAccount").ToString()
            provider.GetChecks(AcctTransactions, account, startDate, GEndDate)
            provider.GetBillPayChecks(AcctTransactions, account, startDate, GEndDate)
        Finally
            provider.Dispose()
        End Try

        For i As Integer = first To AcctTransactions.Count - 1
            Dim row As CommonTables.BankTransactionsRow = AcctTransactions(i)
            row("AccountId") = pref.Id
            row("BankAcctId") = pref.Id.ToString()
            row.Message = pref.Name
            row("AccountNumber") = pref.AccountNumber
            row("RoutingNumber") = pref.RoutingNumber
            row("Export") = False
            row.Status = ReviewStatus(row)
        Next
        Return AcctTransactions.Count - first
    End Function

    ''' <summary>
    ''' "Check Voided" for a void (TranType Void or no amount), else "Check Issued"; "Already Exported"
    ''' or "Already Ignored" when the store holds the check with the same account, number and amount.
    ''' </summary>
    Private Function ReviewStatus(row As CommonTables.BankTransactionsRow) As String
        For Each done As PostivePayData.IsssedChecksRow In ExportedChecks
            If done.BankAccount = row("AccountNumber").ToString() AndAlso done.CheckNumber = row.RefNo AndAlso done.Amount = row.Amount Then
                Return If(done.ExportFileName.StartsWith("Ignored on"), "Already Ignored", "Already Exported")
            End If
        Next
        Return If(row.TranType = "Void" OrElse row.Amount = 0, "Check Voided", "Check Issued")
    End Function

    ''' <summary>The CompanyFiles row whose FileName is the account's CompanyFile, or Nothing.</summary>
    Private Function FindCompanyFile(pref As CommonTables.PositivePayPreferencesRow) As DataRow
        For Each company As DataRow In StartUp.GQBCompaniesFile.Rows
            If String.Equals(company("FileName").ToString(), pref("CompanyFile").ToString(), StringComparison.OrdinalIgnoreCase) Then Return company
        Next
        Return Nothing
    End Function

    ''' <summary>Asks for the company, edition, year and country of a company file not yet described, and saves them.</summary>
    Private Function AskCompanyFile(pref As CommonTables.PositivePayPreferencesRow) As DataRow
        Using dlg As New fmAddModQBFile()
            dlg.SetData(pref.CompanyName, pref.Name, pref("CompanyFile").ToString(), "", "", "US")
            If dlg.ShowDialog() <> DialogResult.OK Then Return Nothing
            Dim name, description, fullName, version, year, country As String
            dlg.GetData(name, description, fullName, version, year, country)
            Dim company As DataRow = StartUp.GQBCompaniesFile.NewRow()
            company("FileName") = pref("CompanyFile")
            company("CompanyName") = name
            company("Description") = description
            company("Version") = version
            company("Year") = year
            company("Country") = country
            StartUp.GQBCompaniesFile.Rows.Add(company)
            StartUp.GQBCompaniesFile.WriteXml(IO.Path.Combine(StartUp.GApplicationSettings.SharedDataPath, CompanyFilesFileName))
            Return company
        End Using
    End Function

    ''' <summary>
    ''' Opens the account's accounting software by its edition: the online provider for the online
    ''' edition, else the desktop provider on the company file. Interactive, a failed connection shows
    ''' the connection-error page, whose "Try again" tries once more.
    ''' </summary>
    Private Function OpenProvider(pref As CommonTables.PositivePayPreferencesRow, company As DataRow, interactive As Boolean) As AcctingBaseClass.AcctSoftBaseClass
        Do
            Try
                If company("Version").ToString() = OnlineEdition Then
                    If interactive AndAlso Not QuickBooksOnline.QBOProviderOAuth2.HasTokenFile(pref.Id) Then
                        Using connect As New dlgConnectToQuickBooks()
                            If connect.ShowDialog() <> DialogResult.OK Then Throw New OperationCanceledException("Connection to the accounting software cancelled.")
                        End Using
                    End If
                    QuickBooksOnline.dlgConnectToQB.CreateForm = Function() New dlgConnectToQuickBooks()
                    Dim online As New QuickBooksOnline.QBOProviderOAuth2(pref.Id)
                    If Not online.QBConnected Then Throw New Exception(My.Resources.QBConnectionFailed)
                    Return online
                End If
                Dim file As String = IO.Path.Combine(StartUp.GApplicationSettings.SharedDataPath, company("FileName").ToString())
                Return New QBClass.QBProvider(file, company("Version").ToString(), company("Country").ToString())
            Catch ex As Exception When interactive AndAlso Not TypeOf ex Is OperationCanceledException
                Logger.log.Error($"Connection for account {pref.Name} failed.", ex)
                Using errorPage As New webviewQBError()
                    errorPage.SetURL(If(ex.InnerException, ex).HResult.ToString("X8"), ex.Message)
                    If errorPage.ShowDialog() <> DialogResult.OK Then Throw
                End Using
            End Try
        Loop
    End Function

    ''' <summary>Fills the typed table from its XML file, when there is one.</summary>
    Private Sub ReadTable(table As DataTable, file As String)
        If IO.File.Exists(file) Then table.ReadXml(file)
        table.AcceptChanges()
    End Sub

    ''' <summary>Reads the exported-checks store: plain XML in the demo, else encrypted with the software key.</summary>
    Private Sub LoadExportedChecks(folder As String)
        ExportedChecksLocation = IO.Path.Combine(folder, "ExportedChecks.xml")
        eExportedChecksLocation = IO.Path.Combine(folder, "eExportedChecks.xml")
        ExportedChecks.Clear()
        If StartUp.ShowDemo Then
            ReadTable(ExportedChecks, ExportedChecksLocation)
        ElseIf IO.File.Exists(eExportedChecksLocation) Then
            CommonFucntions.CommonFunctions.ReadDataTableFromFileAES(ExportedChecks, eExportedChecksLocation, StartUp._SoftwareKey.SoftwareKey.ToUpper)
            ExportedChecks.AcceptChanges()
        End If
    End Sub

    ''' <summary>Writes the audit rows added since the last save to the program's audit log (AuditLog.log).</summary>
    Public Sub SaveAuditLog()
        For Each row As PostivePayData.AuditLogRow In AuditLog
            If row.RowState = DataRowState.Added AndAlso StartUp.G_AuditLog IsNot Nothing Then
                StartUp.G_AuditLog.Write(SessionId, row.User, 0, Environment.MachineName, row._Date, row.Action, row.Summary,
                                         If(StartUp.GRegConfig Is Nothing, 0, StartUp.GRegConfig.BusinessID), AppConfig.GPPImpConfig.FSPID, row.Details, "")
            End If
        Next
        AuditLog.AcceptChanges()
    End Sub

    ''' <summary>Runs on every way out of the program: saves what is pending.</summary>
    Public Sub CloseApplication()
        SaveAuditLog()
        Logger.log.Info("Application closed.")
    End Sub

    ''' <summary>
    ''' Encrypts contents in place, ASCII-armoured, to the OpenPGP public key in the endpoint's
    ''' PgpPublicKeyFile; a PgpEncryptionType other than "PGP" names the symmetric algorithm (e.g.
    ''' AES256). False, with the reason logged, when the key file is missing or the OpenPGP component
    ''' refuses the key or the job (also when its licence check refuses it).
    ''' </summary>
    Public Function PgpEncryptString(endpoint As EndPointSetting, ByRef contents As String) As Boolean
        Dim keyFile = endpoint.PgpPublicKeyFile
        If String.IsNullOrWhiteSpace(keyFile) OrElse Not IO.File.Exists(keyFile) Then
            Logger.log.Error($"The export to {endpoint.EndPointName} asks for {endpoint.PgpEncryptionType} encryption, but its OpenPGP public key file ""{keyFile}"" is not set or not found.")
            Return False
        End If
        Try
            Using pgp As New nsoftware.MeltaBex.Openpgp()
                pgp.RecipientKeys.Add(New nsoftware.MeltaBex.Key(keyFile))
                If Not endpoint.PgpEncryptionType.Equals("PGP", StringComparison.OrdinalIgnoreCase) Then pgp.EncryptingAlgorithm = endpoint.PgpEncryptionType
                pgp.ASCIIArmor = True
                pgp.InputMessage = contents
                pgp.Encrypt()
                contents = pgp.OutputMessage
            End Using
            Return True
        Catch ex As Exception
            Logger.log.Error($"Encrypting the export to {endpoint.EndPointName} with the key {keyFile} failed: {ex.Message}", ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Asks the vendor's subscription service for the status of the business's subscription; Nothing
    ''' when the service cannot be reached or answers with an error.
    ''' </summary>
    Public Async Function GetSubscriptionStatus(businessId As String, softwareKey As String, productName As String, demo As Boolean) As Threading.Tasks.Task(Of Newtonsoft.Json.Linq.JObject)
        Dim request As New Newtonsoft.Json.Linq.JObject From {{"BusinessID", businessId}, {"SoftwareKey", softwareKey}, {"ProductName", productName}, {"Demo", demo}}
        Try
            Using client As New Net.Http.HttpClient() With {.Timeout = TimeSpan.FromSeconds(30)}
                Using content As New Net.Http.StringContent(request.ToString(), Text.Encoding.UTF8, "application/json")
                    Using reply As Net.Http.HttpResponseMessage = Await client.PostAsync(AppConfig.GFIConfig.AppCore_Url_Base & "api/SubscriptionStatus", content).ConfigureAwait(False)
                        Dim body As String = Await reply.Content.ReadAsStringAsync().ConfigureAwait(False)
                        If Not reply.IsSuccessStatusCode Then
                            Logger.log.Info($"Subscription service answered {CInt(reply.StatusCode)}: {body}")
                            Return Nothing
                        End If
                        Dim status As Newtonsoft.Json.Linq.JObject = Newtonsoft.Json.Linq.JObject.Parse(body)
                        Logger.log.Info($"Subscription status of business {businessId}: {status("SubscriptionStatus")} {status("Reason")}")
                        Return status
                    End Using
                End Using
            End Using
        Catch ex As Exception
            Logger.log.Error("Subscription status could not be read.", ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>The demo chosen on the registration form: the program starts as the demo.</summary>
    Public Sub ProcessDemoRequest(form As fmRegistration)
        Logger.log.Info(My.Resources.EnteringDemo.Replace("<%AppName%>", AppConfig.GPPImpConfig.ServiceName))
        StartUp.GDemoImportNbr = 0
        StartUp.ShowDemo = True
        form.DialogResult = DialogResult.OK
        form.Hide()
    End Sub

    ''' <summary>The vendor's shop for this business, in the browser.</summary>
    Public Sub PurchaseNow()
        OpenInBrowser($"{AppConfig.GFIConfig.AppCore_Url_Base}Purchase?businessid={If(StartUp.GRegConfig Is Nothing, 0, StartUp.GRegConfig.BusinessID)}&productname={Uri.EscapeDataString(My.Application.Info.ProductName)}")
    End Sub

    ''' <summary>The help page of a window (topic) and section, on the financial institution's site.</summary>
    Public Sub ShowHelp(topic As String, section As String)
        OpenInBrowser($"{FISite()}Help.aspx?topic={Uri.EscapeDataString(topic)}&section={Uri.EscapeDataString(section)}")
    End Sub

    ''' <summary>The vendor's home page.</summary>
    Public Sub ShowHome()
        OpenInBrowser(New Uri(AppConfig.GFIConfig.AppCore_Url_Base).GetLeftPart(UriPartial.Authority) & "/")
    End Sub

    Public Sub GotoFISite()
        OpenInBrowser(FISite())
    End Sub

    Public Sub GotoFIPrivacySite()
        OpenInBrowser(FISite() & "Privacy.aspx")
    End Sub

    ''' <summary>The program's pages on the financial institution's site: FI_CS_URL, the product name without spaces, "/".</summary>
    Private Function FISite() As String
        Return AppConfig.GFIConfig.FI_CS_URL & My.Application.Info.ProductName.Replace(" ", "") & "/"
    End Function

    Private Sub OpenInBrowser(url As String)
        Logger.log.Info("Opening " & url)
        Try
            If Environment.OSVersion.Platform = PlatformID.Unix Then Process.Start("xdg-open", url) Else Process.Start(url)
        Catch ex As Exception
            Logger.log.Error("No browser opened " & url, ex)
        End Try
    End Sub

    ''' <summary>A message for the user; in unattended mode it goes to the log instead.</summary>
    Friend Sub ShowMessage(text As String)
        If StartUp.IsUnattendedMode Then
            Logger.log.Info(text)
        Else
            MessageBox.Show(text)
        End If
    End Sub

End Module
