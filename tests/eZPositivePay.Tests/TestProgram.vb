''' <summary>
''' The program state the eZPositivePay tests share: the settings of a demo run, the made company file of the
''' desktop accounting stand-in, account preferences, unattended runs and the store of exported checks.
''' </summary>
Friend Module TestProgram

    ''' <summary>Settings of a demo run on the data folder, files written to folder\out, with one endpoint (default "Folder", to a folder).</summary>
    Friend Sub Setup(folder As String, Optional endpoint As EndPointSetting = Nothing)
        AppConfig.GFIConfig = New Configuration.FIBrandingConfig
        AppConfig.GPPImpConfig = New Configuration.PositivePayImportConfig With {.ServiceName = "eZPositivePay"}
        StartUp.GApplicationSettings = New PPUserApplicationSettings With {.SharedDataPath = folder, .DefaultFileLocation = Path.Combine(folder, "out")}
        StartUp.GApplicationSettings.EndPoints.Add(If(endpoint, New EndPointSetting With {.EndPointName = "Folder", .ExportType = "File"}))
        StartUp.ShowDemo = True
        Directory.CreateDirectory(StartUp.GApplicationSettings.DefaultFileLocation)
    End Sub

    ''' <summary>The company file Made.xml ("Made Company") holding body, listed in the company files.</summary>
    Friend Sub WriteCompany(folder As String, body As String)
        File.WriteAllText(Path.Combine(folder, "Made.xml"), "<CompanyFile Name='Made'>" & body & "</CompanyFile>")
        Dim companies As New CommonTables.CompanyFilesDataTable
        companies.Rows.Add(Nothing, "Made.xml", "Made Company", "", "QuickBooks Pro", "2024", "US")
        companies.WriteXml(Path.Combine(folder, PPImportUIProcess.CompanyFilesFileName))
    End Sub

    Friend Function Check(id As String, day As String, number As String, account As String, payee As String, amount As String) As String
        Return $"<CheckRet><TxnID>{id}</TxnID><TxnDate>{day}</TxnDate><RefNumber>{number}</RefNumber><AccountRef><FullName>{account}</FullName></AccountRef>" &
               $"<PayeeEntityRef><FullName>{payee}</FullName></PayeeEntityRef><Amount>{amount}</Amount></CheckRet>"
    End Function

    Friend Sub AddAccount(prefs As CommonTables.PositivePayPreferencesDataTable, name As String, number As String, format As String, qbAccount As String, companyFile As String, Optional endPoint As String = "Folder")
        Dim row = CType(prefs.NewRow(), CommonTables.PositivePayPreferencesRow)
        row.Name = name
        row.AccountNumber = number
        row.RoutingNumber = "021000021"
        row.CompanyName = "Made Company"
        row.ExportFormat = format
        row.FilePrefix = "PP-" & name
        row.EndPoint = endPoint
        row("QBAccount") = qbAccount
        row("CompanyFile") = companyFile
        row("StartDate") = "2026-01-01"
        prefs.Rows.Add(row)
    End Sub

    ''' <summary>Runs action as the unattended run does (no dialogs).</summary>
    Friend Sub RunUnattended(action As Action)
        StartUp.IsUnattendedMode = True
        Try
            action()
        Finally
            StartUp.IsUnattendedMode = False
        End Try
    End Sub

    Friend Function StoredChecks(folder As String) As PostivePayData.IsssedChecksDataTable
        StoredChecks = New PostivePayData.IsssedChecksDataTable
        StoredChecks.ReadXml(Path.Combine(folder, "ExportedChecks.xml"))
    End Function
End Module
