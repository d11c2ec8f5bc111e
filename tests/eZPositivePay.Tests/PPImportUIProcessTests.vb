''' <summary>
''' The program's work behind the licence gate, as the demo runs it: the shared data folder holds the
''' account preferences, the company files and a made company file of the desktop accounting stand-in.
''' </summary>
<Collection("program state")>
Public Class PPImportUIProcessTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets its own GUID data folder, which Dispose deletes.
    ''' </summary>
    Private ReadOnly _folder As String = Path.Combine(Path.GetTempPath(), "ezpp-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Setup(_folder)
        ' Checking: issued 1001 (exported before), 1002, void 1003, bill payment 1004 (ignored before),
        ' 999 dated before the start date; Payroll Checking: issued 5001.
        WriteCompany(_folder,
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
            "<BankAccountRef><FullName>Checking</FullName></BankAccountRef><Amount>435.00</Amount></BillPaymentCheckRet>")
        Dim prefs As New CommonTables.PositivePayPreferencesDataTable
        ' Operating and Payroll read different bank accounts of the same company file.
        AddAccount(prefs, "Operating", "111", "CSV", "Checking", "Made.xml")
        AddAccount(prefs, "Payroll", "222", "CSV", "Payroll Checking", "Made.xml")
        ' Elsewhere names a company file that is not among the company files, so it must load
        ' nothing.
        AddAccount(prefs, "Elsewhere", "333", "CSV", "Checking", "NotDescribed.xml")
        prefs.WriteXml(Path.Combine(_folder, PPImportUIProcess.PreferencesFileName))
        ' The store already holds checks 1001 and 1004 for account 111, one with an export file
        ' name and one with an Ignored note; these give the Already Exported and Already Ignored
        ' statuses.
        Dim store As New PostivePayData.IsssedChecksDataTable
        store.Rows.Add(Nothing, "021000021", "111", #2/1/2026#, "1001", 150D, #2/10/2026#, "PP.2026021010000000", "Acme")
        store.Rows.Add(Nothing, "021000021", "111", #2/5/2026#, "1004", 435D, #2/10/2026#, "Ignored on 2/10/2026", "Northwind")
        store.WriteXml(Path.Combine(_folder, "ExportedChecks.xml"))
    End Sub

    Private Shared Function Statuses(account As String) As String()
        ' Picks the rows whose Message is the account name, sorts them by RefNo and formats each
        ' one, such as "1002 Check Issued 82.45".
        Return PPImportUIProcess.AcctTransactions.Where(Function(r) r.Message = account).OrderBy(Function(r) r.RefNo).Select(Function(r) $"{r.RefNo} {r.Status} {r.Amount:0.00}").ToArray()
    End Function

    <Fact>
    Public Sub LoadsEachAccountsIssuedAndVoidedChecksMarkingThoseAlreadyExportedOrIgnored()
        Assert.True(PPImportUIProcess.LoadAccounts(False))

        ' Check 999 is missing because it is dated before the start date; voided 1003 shows 0.00,
        ' and bill payment 1004 is listed by its check number.
        Assert.Equal({"1001 Already Exported 150.00", "1002 Check Issued 82.45", "1003 Check Voided 0.00", "1004 Already Ignored 435.00"}, Statuses("Operating"))
        Assert.Equal({"5001 Check Issued 1250.00"}, Statuses("Payroll"))
        Assert.Empty(Statuses("Elsewhere"))
        Dim payroll = PPImportUIProcess.AcctTransactions.Single(Function(r) r.Message = "Payroll")
        ' The Payroll row carries the account number 222 and the routing number from its
        ' preferences.
        Assert.Equal({"2", "222", "021000021"}, {payroll("AccountId").ToString(), payroll("AccountNumber").ToString(), payroll("RoutingNumber").ToString()})
        Assert.Equal({1, 2}, {PPImportUIProcess.GMatchNbr, PPImportUIProcess.GTransactionNbr})
        Assert.Equal(#1/1/2026#, PPImportUIProcess.GStartDate)
    End Sub

    <Fact>
    Public Sub UnattendedRunExportsWhatTheReviewChecksAndRecordsIt()
        ' No dialogs are shown; the run exports and records whatever the review has checked.
        RunUnattended(AddressOf PPImportUIProcess.ProcessUnattended)

        Dim operating = File.ReadAllLines(Directory.GetFiles(StartUp.GApplicationSettings.DefaultFileLocation, "PP-Operating.*.csv").Single())
        ' Only 1002 and 1003 are written, one line each; 1001 and 1004 are already in the store,
        ' so they are not exported again.
        Assert.Equal(2, operating.Length)
        Assert.Contains(operating, Function(l) l.Contains("1002"))
        Assert.Contains(operating, Function(l) l.Contains("1003"))
        ' Each account is written to its own file, named by its prefix.
        Assert.Single(Directory.GetFiles(StartUp.GApplicationSettings.DefaultFileLocation, "PP-Payroll.*.csv"))
        ' The store keeps the two earlier checks and adds 1002, 1003 and 5001.
        Assert.Equal({"1001", "1002", "1003", "1004", "5001"}, StoredChecks(_folder).Select(Function(r) r.CheckNumber).OrderBy(Function(n) n).ToArray())
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Deletes this test's data folder.
        Directory.Delete(_folder, True)
    End Sub
End Class
