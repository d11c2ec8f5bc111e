Imports eZPositivePay

''' <summary>
''' The program's work behind the licence gate, as the demo runs it: the shared data folder holds the
''' account preferences, the company files and a made company file of the desktop accounting stand-in.
''' </summary>
<Collection("program state")>
Public Class PPImportUIProcessTests
    Implements IDisposable

    Private ReadOnly _folder As String = Path.Combine(Path.GetTempPath(), "ezpp-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(_folder)
        AppConfig.GFIConfig = New Configuration.FIBrandingConfig
        AppConfig.GPPImpConfig = New Configuration.PositivePayImportConfig With {.ServiceName = "eZPositivePay"}
        StartUp.GApplicationSettings = New PPUserApplicationSettings With {.SharedDataPath = _folder, .DefaultFileLocation = Path.Combine(_folder, "out")}
        StartUp.GApplicationSettings.EndPoints.Add(New EndPointSetting With {.EndPointName = "Folder", .ExportType = "File"})
        StartUp.ShowDemo = True
        Directory.CreateDirectory(StartUp.GApplicationSettings.DefaultFileLocation)
        ' Checking: issued 1001 (exported before), 1002, void 1003, bill payment 1004 (ignored before),
        ' 999 dated before the start date; Payroll Checking: issued 5001.
        File.WriteAllText(Path.Combine(_folder, "Made.xml"),
            "<CompanyFile Name='Made'>" &
            "<AccountRet><FullName>Checking</FullName><AccountType>Bank</AccountType></AccountRet>" &
            "<AccountRet><FullName>Payroll Checking</FullName><AccountType>Bank</AccountType></AccountRet>" &
            "<AccountRet><FullName>Accounts Payable</FullName><AccountType>AccountsPayable</AccountType></AccountRet>" &
            Check("1A", "2026-02-01", "1001", "Checking", "Acme", "150.00") &
            Check("1B", "2026-02-02", "1002", "Checking", "Bayside", "82.45") &
            Check("1C", "2026-02-03", "1003", "Checking", "Harbor", "0.00") &
            Check("1D", "2025-12-30", "999", "Checking", "Old", "10.00") &
            Check("1E", "2026-02-04", "5001", "Payroll Checking", "Jordan", "1250.00") &
            "<BillPaymentCheckRet><TxnID>2A</TxnID><TxnDate>2026-02-05</TxnDate><RefNumber>1004</RefNumber>" &
            "<PayeeEntityRef><FullName>Northwind</FullName></PayeeEntityRef><APAccountRef><FullName>Accounts Payable</FullName></APAccountRef>" &
            "<BankAccountRef><FullName>Checking</FullName></BankAccountRef><Amount>435.00</Amount></BillPaymentCheckRet>" &
            "</CompanyFile>")
        Dim companies As New CommonTables.CompanyFilesDataTable
        companies.Rows.Add(Nothing, "Made.xml", "Made Company", "", "QuickBooks Pro", "2024", "US")
        companies.WriteXml(Path.Combine(_folder, PPImportUIProcess.CompanyFilesFileName))
        Dim prefs As New CommonTables.PositivePayPreferencesDataTable
        AddAccount(prefs, "Operating", "111", "CSV", "Checking", "Made.xml")
        AddAccount(prefs, "Payroll", "222", "CSV", "Payroll Checking", "Made.xml")
        AddAccount(prefs, "Elsewhere", "333", "CSV", "Checking", "NotDescribed.xml")
        prefs.WriteXml(Path.Combine(_folder, PPImportUIProcess.PreferencesFileName))
        Dim store As New PostivePayData.IsssedChecksDataTable
        store.Rows.Add(Nothing, "021000021", "111", #2/1/2026#, "1001", 150D, #2/10/2026#, "PP.2026021010000000", "Acme")
        store.Rows.Add(Nothing, "021000021", "111", #2/5/2026#, "1004", 435D, #2/10/2026#, "Ignored on 2/10/2026", "Northwind")
        store.WriteXml(Path.Combine(_folder, "ExportedChecks.xml"))
    End Sub

    Private Shared Function Check(id As String, day As String, number As String, account As String, payee As String, amount As String) As String
        Return $"<CheckRet><TxnID>{id}</TxnID><TxnDate>{day}</TxnDate><RefNumber>{number}</RefNumber><AccountRef><FullName>{account}</FullName></AccountRef>" &
               $"<PayeeEntityRef><FullName>{payee}</FullName></PayeeEntityRef><Amount>{amount}</Amount></CheckRet>"
    End Function

    Private Shared Sub AddAccount(prefs As CommonTables.PositivePayPreferencesDataTable, name As String, number As String, format As String, qbAccount As String, companyFile As String)
        Dim row = CType(prefs.NewRow(), CommonTables.PositivePayPreferencesRow)
        row.Name = name
        row.AccountNumber = number
        row.RoutingNumber = "021000021"
        row.CompanyName = "Made Company"
        row.ExportFormat = format
        row.FilePrefix = "PP-" & name
        row.EndPoint = "Folder"
        row("QBAccount") = qbAccount
        row("CompanyFile") = companyFile
        row("StartDate") = "2026-01-01"
        prefs.Rows.Add(row)
    End Sub

    Private Shared Function Statuses(account As String) As String()
        Return PPImportUIProcess.AcctTransactions.Where(Function(r) r.Message = account).OrderBy(Function(r) r.RefNo).Select(Function(r) $"{r.RefNo} {r.Status} {r.Amount:0.00}").ToArray()
    End Function

    <Fact>
    Public Sub LoadsEachAccountsIssuedAndVoidedChecksMarkingThoseAlreadyExportedOrIgnored()
        Assert.True(PPImportUIProcess.LoadAccounts(False))

        Assert.Equal({"1001 Already Exported 150.00", "1002 Check Issued 82.45", "1003 Check Voided 0.00", "1004 Already Ignored 435.00"}, Statuses("Operating"))
        Assert.Equal({"5001 Check Issued 1250.00"}, Statuses("Payroll"))
        Assert.Empty(Statuses("Elsewhere"))
        Dim payroll = PPImportUIProcess.AcctTransactions.Single(Function(r) r.Message = "Payroll")
        Assert.Equal({"2", "222", "021000021"}, {payroll("AccountId").ToString(), payroll("AccountNumber").ToString(), payroll("RoutingNumber").ToString()})
        Assert.Equal({1, 2}, {PPImportUIProcess.GMatchNbr, PPImportUIProcess.GTransactionNbr})
        Assert.Equal(#1/1/2026#, PPImportUIProcess.GStartDate)
    End Sub

    <Fact>
    Public Sub UnattendedRunExportsWhatTheReviewChecksAndRecordsIt()
        StartUp.IsUnattendedMode = True
        Try
            PPImportUIProcess.ProcessUnattended()
        Finally
            StartUp.IsUnattendedMode = False
        End Try

        Dim operating = File.ReadAllLines(Directory.GetFiles(StartUp.GApplicationSettings.DefaultFileLocation, "PP-Operating.*.csv").Single())
        Assert.Equal(2, operating.Length)
        Assert.Contains(operating, Function(l) l.Contains("1002"))
        Assert.Contains(operating, Function(l) l.Contains("1003"))
        Assert.Single(Directory.GetFiles(StartUp.GApplicationSettings.DefaultFileLocation, "PP-Payroll.*.csv"))
        Dim store As New PostivePayData.IsssedChecksDataTable
        store.ReadXml(Path.Combine(_folder, "ExportedChecks.xml"))
        Assert.Equal({"1001", "1002", "1003", "1004", "5001"}, store.Select(Function(r) r.CheckNumber).OrderBy(Function(n) n).ToArray())
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(_folder, True)
    End Sub
End Class
