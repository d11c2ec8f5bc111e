''' <summary>
''' Tests DataMapper against a fresh temp folder for each test instance, which Dispose deletes. Each
''' test first writes a DMGroups.xml listing its map files, then builds a DataMapper on that folder.
''' It adds rules to DataMap_TB and runs mapping over a bank-transaction table made from memo
''' strings. The shared constructor sets the registration-service setting to the local test server
''' once, before any mapper that takes a key is built. Together the tests cover keyword rules, rule
''' order with defaults, exact rules, saving and switching map files, converting old Autofill.xml
''' rules, and the subscription check clearing Active flags.
''' </summary>
Public Class DataMapperTests
    Implements IDisposable

    Private Const Key As String = "ABCD-EFGH-IJKL-MNOP"
    ''' <summary>
    ''' xUnit creates a new instance for each test, so every test gets its own folder.
    ''' </summary>
    Private ReadOnly _folder As String = Path.Combine(Path.GetTempPath(), "DataMapTests", Guid.NewGuid().ToString("N"))

    ' The vendor's subscription service: the stand-in server, started once.
    Shared Sub New()
        ' A shared constructor runs once before the first instance. The setting is therefore in
        ' place before any DataMapper built with a key contacts the service.
        Global.EVRETIX.DataMap.My.MySettings.Default("EVRETIX_DataMap_DataMapperWS_WS_Registration") =
            StubServers.Server.Start() & "WebServices/ws/WS_Registration.asmx"
    End Sub

    Public Sub New()
        Directory.CreateDirectory(_folder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(_folder, True)
    End Sub

    ' The folder's DMGroups.xml, listing the given map files as subscribed.
    Private Sub WriteGroups(ParamArray files As String())
        Dim groups As New DataMap.DMGroupsDataTable
        For Each f In files
            ' Each file name also serves as its display name, and every listed file starts as
            ' Active (subscribed).
            groups.AddDMGroupsRow(f, f, "", True)
        Next
        groups.WriteXml(Path.Combine(_folder, "DMGroups.xml"))
    End Sub

    Private Function NewMapper(ParamArray files As String()) As DataMapper
        WriteGroups(files)
        Return New DataMapper(_folder)
    End Function

    Private Shared Function Transactions(ParamArray memos As String()) As CommonTables.BankTransactionsDataTable
        Dim table As New CommonTables.BankTransactionsDataTable
        For Each memo In memos
            Dim row = table.NewBankTransactionsRow()
            row.Memo = memo
            ' Memos containing "DEPOSIT" get +50 and all others get −50. The amount's sign selects
            ' the income or expense default in MatchTransactions.
            row.Amount = If(memo.Contains("DEPOSIT"), 50D, -50D)
            table.AddBankTransactionsRow(row)
        Next
        Return table
    End Function

    <Fact>
    Public Sub MapTransactionsFillsBlankFieldsWhenEveryKeywordIsInTheMemo()
        Dim mapper = NewMapper("AutoFill0.xml")
        ' The keywords are comma-separated, and every one must appear in the memo. "ACME PARTS"
        ' has ACME but not FUEL, so its fields stay empty.
        mapper.DataMap_TB.AddDataMapsRow("ACME,FUEL", "Acme Fuel", "Auto:Fuel", "Admin", "Job", "1", "Check", "", "False", "", "")
        Dim trans = Transactions("ACME FUEL #12", "ACME PARTS", "ACME FUEL 2")
        ' A field that is already filled is kept: this row keeps the payee "Kept" but still has
        ' its blank Account filled by the rule.
        trans(2).Payee = "Kept"

        mapper.MapTransactions(trans)

        Assert.Equal({"Acme Fuel", "", "Kept"}, {trans(0).Payee, trans(1).Payee, trans(2).Payee})
        Assert.Equal("Auto:Fuel|Admin|Check|Job", String.Join("|", trans(0).Account, trans(0)("TranClass"), trans(0).TranType, trans(0)("CustomerJob")))
        Assert.Equal("Auto:Fuel", trans(2).Account)
    End Sub

    <Fact>
    Public Sub MatchTransactionsTakesRulesByOrderThenTheDefaults()
        Dim mapper = NewMapper("AutoFill0.xml")
        ' "ACME FUEL" matches both rules. The rule ordered "1" sets the payee, and this order-"2"
        ' rule still fills Account, which the first rule left blank.
        mapper.DataMap_TB.AddDataMapsRow("ACME", "Second", "Second", "", "", "2", "", "", "False", "", "")
        mapper.DataMap_TB.AddDataMapsRow("FUEL", "First", "", "", "", "1", "", "", "False", "", "")
        Dim trans = Transactions("ACME FUEL", "PAYROLL", "DEPOSIT")

        ' PAYROLL matches no rule and is negative, so it gets the default payee and "Expenses".
        ' DEPOSIT is positive and gets "Income". With the last argument False, "Admin" is not
        ' written into TranClass.
        mapper.MatchTransactions(trans, "Default Payee", "Expenses", "Income", "Admin", False)

        Assert.Equal("First|Second", trans(0).Payee & "|" & trans(0).Account)
        Assert.Equal("Default Payee|Expenses", trans(1).Payee & "|" & trans(1).Account)
        Assert.Equal("Income", trans(2).Account)
        Assert.Equal("", trans(1)("TranClass").ToString)
    End Sub

    <Fact>
    Public Sub AnExactRuleMatchesTheWholeValueOnly()
        Dim mapper = NewMapper("AutoFill0.xml")
        ' "True" makes this rule exact: it matches only a payee equal to "ACME". "ACME FUEL #12"
        ' therefore misses it and falls through to the keyword rule FUEL.
        mapper.DataMap_TB.AddDataMapsRow("ACME", "Acme Corp", "", "", "", "1", "", "", "True", "", "")
        mapper.DataMap_TB.AddDataMapsRow("FUEL", "Fuel Co", "", "", "", "2", "", "", "False", "", "")
        Dim trans = Transactions("", "")
        trans(0).Payee = "ACME"
        trans(1).Payee = "ACME FUEL #12"

        mapper.MatchTransactionField("Payee", "Payee", trans(0))
        mapper.MatchTransactionField("Payee", "Payee", trans(1))

        Assert.Equal("Acme Corp", trans(0).Payee)
        Assert.Equal("Fuel Co", trans(1).Payee)
    End Sub

    <Fact>
    Public Sub MapFilesAreSavedAndReadBack()
        Dim mapper = NewMapper("AutoFill0.xml", "AutoFill1.xml")
        mapper.DataMap_TB.AddDataMapsRow("RENT", "Landlord", "Rent", "", "", "1", "", "", "False", "", "")
        ' SaveDataMap writes to the file that is currently loaded, here the first listed file.
        mapper.SaveDataMap()

        ' ReadDataMapFile takes the GroupID as a string. Switching to the second, still empty file
        ' clears the rules, and switching back reloads the saved rule. A new DataMapper on the
        ' same folder also loads that first file.
        mapper.ReadDataMapFile(mapper.DataMapFile_TB(1).GroupID.ToString)
        Assert.Equal(0, mapper.DataMap_TB.Count)
        mapper.ReadDataMapFile(mapper.DataMapFile_TB(0).GroupID.ToString)
        Assert.Equal("Landlord", mapper.DataMap_TB(0).Payee)
        Assert.Equal("Landlord", New DataMapper(_folder).DataMap_TB(0).Payee)
    End Sub

    <Fact>
    Public Sub ANewMapFileCanBeReadAgain()
        Dim mapper = NewMapper("AutoFill0.xml")   ' AutoFill0.xml is made here

        ' Reading back a map file that the constructor just created gives an empty rule table,
        ' with no exception.
        mapper.ReadDataMapFile(mapper.DataMapFile_TB(0).GroupID.ToString)

        Assert.Equal(0, mapper.DataMap_TB.Count)
    End Sub

    <Fact>
    Public Sub OldFormatRulesAreConverted()
        Dim old As New DataSet("Autofill")
        Dim t = old.Tables.Add("Alias")
        For Each c In {"memo", "Payee", "Account", "TranClass"}
            t.Columns.Add(c)
        Next
        ' In the old format, keywords are joined with "%". Conversion turns "ACME%FUEL" into
        ' "ACME,FUEL".
        t.Rows.Add("ACME%FUEL", "Acme Fuel", "Auto:Fuel", "")
        old.WriteXml(Path.Combine(_folder, "Autofill.xml"))
        WriteGroups("AutoFill0.xml")

        ' The conversion happens in the keyed constructor, which finds Autofill.xml in the folder.
        Dim mapper As New DataMapper(_folder, Key)

        Assert.Equal("ACME,FUEL|Acme Fuel", mapper.DataMap_TB(0).Keywords & "|" & mapper.DataMap_TB(0).Payee)
    End Sub

    <Fact>
    Public Sub AnUnpaidKeyLeavesEveryMapFileInactive()
        WriteGroups("AutoFill0.xml", "AutoFill1.xml")

        ' For this key the service reports no subscribed file. The Active flags are cleared in
        ' memory and written back to DMGroups.xml, as the reread below confirms.
        Dim mapper As New DataMapper(_folder, Key)

        Assert.All(mapper.DataMapFile_TB, Sub(g) Assert.False(g.Active))
        Dim saved As New DataMap.DMGroupsDataTable
        saved.ReadXml(Path.Combine(_folder, "DMGroups.xml"))
        Assert.All(saved, Sub(g) Assert.False(g.Active))
    End Sub

End Class
