Imports System.Text
Imports FormatTable = BankAccount.TranMappings.ExcelCSVMappingDataTable

''' <summary>
''' The review's export: the format rules through its own row, header and trailer builders on made grid rows,
''' and "Process Checked Items" on a made review, writing both shipped formats to a folder.
''' </summary>
<Collection("program state")>
Public Class ExportFormatTests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets its own GUID folder, which Dispose deletes.
    ''' </summary>
    Private ReadOnly _folder As String = Path.Combine(Path.GetTempPath(), "ezpp-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly _review As fmPositivePayReview
    Private ReadOnly _prefs As New CommonTables.PositivePayPreferencesDataTable

    Public Sub New()
        ' The Collection attribute keeps these tests from running in parallel with others in
        ' "program state". That matters because each constructor resets PPImportUIProcess's shared
        ' fields.
        Setup(_folder)
        ' Cleared so checks recorded by an earlier test are not treated as already exported.
        PPImportUIProcess.ExportedChecks.Clear()
        PPImportUIProcess.ExportedChecksLocation = Path.Combine(_folder, "ExportedChecks.xml")
        ' The review reads the same table, so later changes to _prefs, such as
        ' UseExportDateForVoid, take effect.
        PPImportUIProcess.AccountPreferences = _prefs
        ' Ids must follow insertion order, because AddCheck finds an account's row at position id
        ' − 1.
        AddAccount(1, "Operating", "000123456789", "CSV", "csv")
        AddAccount(2, "Payroll", "000987654321", "FixedWidth", "txt")
        ' Operating: issued 1001, void 1002, issued 1003 (to be ignored); Payroll: issued 5001.
        PPImportUIProcess.AcctTransactions = New CommonTables.BankTransactionsDataTable
        ' RefNo "CHK001001" tests removal of non-digits and of the "CHK" prefix. The payee's
        ' apostrophe, ampersand and comma test quoting and regex cleanup.
        AddCheck(1, "CHK001001", "O'Neil & Sons, Inc.", 125.5D, #1/5/2026#)
        ' A zero amount gives the status "Check Voided" and the V record type.
        AddCheck(1, "1002", "Harbor Printing", 0D, #2/3/2026#)
        AddCheck(1, "1003", "Northwind", 435D, #2/10/2026#)
        AddCheck(2, "5001", "Jordan Rivera", 1250D, #1/15/2026#)
        PPImportUIProcess.GMatchNbr = 1
        PPImportUIProcess.GTransactionNbr = 3
        ' Built after every check is added, because GridRow looks rows up in this review's
        ' ugCheckData.
        _review = New fmPositivePayReview()
        _review.InitializeData()
    End Sub

    Private Sub AddAccount(id As Integer, name As String, number As String, format As String, extension As String)
        TestProgram.AddAccount(_prefs, name, number, format, "", "")
        ' The row TestProgram.AddAccount just added is the last one in the table.
        Dim row = _prefs(_prefs.Count - 1)
        row.Id = id
        row.FileExtension = extension
        ' Starts as "No". The fixed-row test sets it to "Yes" to check how a void's date is
        ' written.
        row.UseExportDateForVoid = "No"
    End Sub

    Private Sub AddCheck(account As Integer, number As String, payee As String, amount As Decimal, day As Date)
        Dim pref = CType(_prefs.Rows(account - 1), CommonTables.PositivePayPreferencesRow)
        Dim row = PPImportUIProcess.AcctTransactions.NewBankTransactionsRow()
        row.RefNo = number
        row.Payee = payee
        row.Amount = amount
        row.TranDate = day
        ' The account name goes in Message, which feeds the fixed row's message token
        ' ("Operating").
        row.Message = pref.Name
        row.Status = If(amount = 0, "Check Voided", "Check Issued")
        row("AccountId") = account
        row("AccountNumber") = pref.AccountNumber
        row("RoutingNumber") = pref.RoutingNumber
        PPImportUIProcess.AcctTransactions.AddBankTransactionsRow(row)
    End Sub

    ''' <summary>A format from "MappingName~Value~ColumnName~DataType~MaxLength" rows.</summary>
    Private Shared Function Format(ParamArray rows As String()) As FormatTable
        Dim table As New FormatTable
        For Each r In rows
            Dim f = r.Split("~"c)
            ' An empty MaxLength becomes DBNull. CObj gives both branches of If the same type.
            table.Rows.Add(f(0), f(1), f(2), f(3), If(f(4) = "", CObj(DBNull.Value), CInt(f(4))))
        Next
        Return table
    End Function

    Private Function GridRow(number As String) As Infragistics.Win.UltraWinGrid.UltraGridRow
        ' Single throws if no grid row, or more than one, has that RefNo.
        Return _review.ugCheckData.Rows.Cast(Of Infragistics.Win.UltraWinGrid.UltraGridRow)().Single(Function(r) r.Cells("RefNo").Value.ToString() = number)
    End Function

    <Fact>
    Public Sub DelimitedRowAppliesEachColumnsTypeInOrderAndMarksVoids()
        ' Traced for CHK001001: ";" joins the fields. Regex [^0-9] on RefNo gives 001001.
        ' StringQuote joins RefNo and Payee with ":" and cuts to 12 characters, giving
        ' CHK001001:ON. "<{0}>" cut to 8 gives <ONeil &. RegexQuote removes non-letters and cuts
        ' to 5, giving ONeil. Then 125.50, RemoveDecimal 12550, date 20260105, True, the constant
        ' PP, and I (V for the void). The Memo column has no type, so it leaves an empty last
        ' field.
        Dim fmt = Format("separator~;~~~", "IssuedCheck~I~~~", "VoidedCheck~V~~~",
                         "~[^0-9]~RefNo~Regex~", "~~RefNo,Payee~StringQuote~12", "~<{0}>~Payee~StringQuote~8",
                         "~[^A-Za-z ]~Payee~RegexQuote~5", "~0.00~Amount~Decimal~", "~RemoveDecimal~Amount~Decimal~",
                         "~yyyyMMdd~TranDate~Date~", "~~Export~Boolean~", "~PP~RefNo~Constant~", "~~Amount~TranType~", "~~Memo~~")

        Assert.Equal("001001;""CHK001001:ON"";""<ONeil &"";""ONeil"";125.50;12550;20260105;True;PP;I;",
                     _review.CreateCSVRow(GridRow("CHK001001"), fmt, _prefs(0)))
        ' The void's zero amount becomes 0.00, and RemoveDecimal turns it into 000.
        Assert.Equal("1002;""1002:Harbor "";""<Harbor "";""Harbo"";0.00;000;20260203;True;PP;V;",
                     _review.CreateCSVRow(GridRow("1002"), fmt, _prefs(0)))
    End Sub

    <Fact>
    Public Sub FixedRowFillsTheTokensAndPadsToTheRowLength()
        ' The fixedrowcolumns tokens fill {0} to {10} in order. Removing CHK leaves 001001, which
        ' becomes 00001001. The amount becomes 0000012550 in cents and 125.50 with the decimal.
        ' TranDate is written as yyMMdd (260105) and datetoformat as 01052026. payeergx keeps only
        ' A–Z and spaces from the payee as given, so "O'Neil & Sons, Inc." becomes "ON  S I". The
        ' whole row is then padded to 120 characters.
        Dim fmt = Format("fixed~true~~~", "rowlength~120~~~", "IssuedCheck~I~~~", "VoidedCheck~V~~~", "dateformat~yyMMdd~~~",
                         "payeeregexexpression~[^A-Z ]~~~", "removefromrefno~CHK~~~",
                         "fixedrowformat~{0}{1:000000000000}{2:00000000}{3:0000000000}|{4:0.00}|{5}|{6:MMddyyyy}|{7}|{8}|{9}|{10}~~~",
                         "fixedrowcolumns~recordtype;bankaccountnumber;refno;amount;amountwithdecimal;trandate;datetoformat;payeergx;payeeupper;bankmarket;message~~~")

        Assert.Equal("I000123456789000010010000012550|125.50|260105|01052026|ON  S I|O'NEIL & SONS, INC.|021000021|Operating".PadRight(120),
                     _review.CreateFixedRow(GridRow("CHK001001"), fmt, _prefs(0)))
        ' A void gets record type V and zero amounts, and its own date written in yyMMdd.
        Assert.StartsWith("V000123456789000010020000000000|0.00|260203|", _review.CreateFixedRow(GridRow("1002"), fmt, _prefs(0)))
        ' A void that takes the date of its earlier export still writes it in the format's dateformat.
        _prefs(0).UseExportDateForVoid = "Yes"
        _review.AddToExports(GridRow("1002"), "PP-Operating")
        Assert.StartsWith("V000123456789000010020000000000|0.00|260203|", _review.CreateFixedRow(GridRow("1002"), fmt, _prefs(0)))
    End Sub

    <Fact>
    Public Sub HeaderAndTrailerCarryTheAccountTotalsAndCountsOnLinesOfTheRowLength()
        ' Traced from the call below: transactioncount 3 gives 00003 and issuecount 2 gives 00002.
        ' totalamount 1234.56 becomes 0000123456 in cents and 1234.56 with the decimal. The header
        ' and trailer dates are today, written in yyMMdd and MMddyyyy.
        Dim fmt = Format("rowlength~60~~~",
                         "headerformat~H{0}{1:000000000000}{2:yyMMdd}{3}~~~", "headercolumns~bankmarket;bankaccountnumber;datetoformat;accountname~~~",
                         "trailerformat~T{0:00000}{1:00000}{2:0000000000}|{3}|{4}|{5}~~~", "trailercolumns~transactioncount;issuecount;totalamount;totalamountwithdecimal;date;clientname~~~")
        Dim lines As New StringBuilder
        lines.AppendLine("D1").AppendLine("D2").AppendLine("D3")

        ' The header goes before the existing lines and the trailer after them, each padded to the
        ' 60-character rowlength. The final newline makes the split end with an empty string.
        _review.AddHeaderAndTrailer(lines, fmt, _prefs(0), 3, 1234.56D, 2)

        Dim today = DateTime.Now
        Assert.Equal({$"H021000021000123456789{today:yyMMdd}Made Company".PadRight(60), "D1", "D2", "D3",
                      $"T00003000020000123456|1234.56|{today:MMddyyyy}|Made Company".PadRight(60), ""},
                     lines.ToString().Split({Environment.NewLine}, StringSplitOptions.None))
    End Sub

    <Fact>
    Public Sub ProcessCheckedItemsWritesEachAccountsFileInItsFormatAndRecordsTheChecks()
        RunUnattended(Sub()
                          ' Selecting 1003 and choosing Ignore keeps it out of the file but still
                          ' records it as ignored.
                          GridRow("1003").Selected = True
                          _review.IgnoreTransactionsToolStripMenuItem.PerformClick()
                          _review.btnExport_Click(_review.btnExport, EventArgs.Empty)
                      End Sub)

        Dim out = StartUp.GApplicationSettings.DefaultFileLocation
        ' The shipped CSV format writes only checks 1001 and 1002. The payee is quoted because it
        ' contains commas, and the void shows 0.00 with V.
        Assert.Equal({"000123456789,CHK001001,01/05/2026,125.50,""O'Neil & Sons, Inc."",I", "000123456789,1002,02/03/2026,0.00,""Harbor Printing"",V"},
                     File.ReadAllLines(Directory.GetFiles(out, "PP-Operating.*.csv").Single()))
        Dim payroll = File.ReadAllLines(Directory.GetFiles(out, "PP-Payroll.*.txt").Single())
        ' The Payroll file holds a header, its one issued check and a trailer, each exactly 80
        ' characters.
        Assert.Equal({"H", "I", "T"}, payroll.Select(Function(l) l.Substring(0, 1)))
        Assert.All(payroll, Sub(l) Assert.Equal(80, l.Length))
        Assert.StartsWith("T09876543210000100001000000125000", payroll(2))
        ' Every check is recorded: exported checks under their file's prefix and 1003 as "Ignored
        ' on" today's date. Sorting makes the comparison independent of record order.
        Assert.Equal({"1002 PP-Operating", $"1003 Ignored on {Date.Now.ToShortDateString()}", "5001 PP-Payroll", "CHK001001 PP-Operating"},
                     StoredChecks(_folder).Select(Function(r) $"{r.CheckNumber} {r.ExportFileName.Split("."c)(0)}").OrderBy(Function(s) s))
        Assert.Contains("Operating account exported 2 and ignored 1 checks", PPImportUIProcess.AuditLog.Last().Details)
        ' Both counters drop to 0 once all checked items are processed.
        Assert.Equal({"0", "0"}, {_review.lblIssuedChecksNumber.Text, _review.lblVoidedCheckNumber.Text})
    End Sub

    <Fact>
    Public Sub ACheckedAlreadyIgnoredCheckIsIgnoredAgainAndNotWritten()
        ' A check already marked "Already Ignored" and ticked for export is counted as ignored
        ' again, not written.
        GridRow("1003").Cells("Status").Value = "Already Ignored"
        GridRow("1003").Cells("Export").Value = True
        RunUnattended(Sub() _review.btnExport_Click(_review.btnExport, EventArgs.Empty))

        Assert.DoesNotContain(File.ReadAllLines(Directory.GetFiles(StartUp.GApplicationSettings.DefaultFileLocation, "PP-Operating.*.csv").Single()), Function(l) l.Contains(",1003,"))
        Assert.Contains("Operating account exported 2 and ignored 1 checks", PPImportUIProcess.AuditLog.Last().Details)
    End Sub

    <Fact>
    Public Sub AnEncryptingEndpointWhoseKeyFileIsMissingEndsInTheEncryptionMessageAndWritesNoFile()
        ' Encryption is turned on with a key file that does not exist. The Operating export fails,
        ' the audit log holds the encryption message, and no file is left in the output folder.
        StartUp.GApplicationSettings.EndPoints(0).PgpEncryptionType = "AES256"
        StartUp.GApplicationSettings.EndPoints(0).PgpPublicKeyFile = Path.Combine(_folder, "missing.asc")
        RunUnattended(Sub() _review.btnExport_Click(_review.btnExport, EventArgs.Empty))

        Assert.Contains("account:Operating. Error:Encryption of Export Failed.  Please check user settings and keys.", PPImportUIProcess.AuditLog.Last().Details)
        Assert.Empty(Directory.GetFiles(StartUp.GApplicationSettings.DefaultFileLocation))
    End Sub

    ' The OpenPGP component refuses every job without a licence, so the shipped example key is not used.
    <Fact>
    Public Sub PgpEncryptStringKeepsTheTextWhenTheUnlicensedComponentRefuses()
        Dim endpoint As New EndPointSetting With {.EndPointName = "Encrypted", .PgpEncryptionType = "AES256",
            .PgpPublicKeyFile = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "ExampleBankPublicKey.asc")}
        Dim contents = "000123456789,1001,01/05/2026,125.50,Acme,I"
        Assert.True(File.Exists(endpoint.PgpPublicKeyFile))

        ' The call returns False and leaves contents as the original text.
        Assert.False(PPImportUIProcess.PgpEncryptString(endpoint, contents))
        Assert.Equal("000123456789,1001,01/05/2026,125.50,Acme,I", contents)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The review is disposed before its folder is deleted, and the delete is recursive.
        _review.Dispose()
        Directory.Delete(_folder, True)
    End Sub
End Class
