' Usage: DataMap.exe [folder [softwareKey]]   (default folder: DataMapExample in the temp folder)
' Keeps the rules in the folder (DMGroups.xml lists the map files, AutoFill0.xml holds the rules), fills a
' bank-transaction table by them, then opens each form on the same DataMapper.
Module Program

    <STAThread>
    Sub Main(args As String())
        Dim folder As String = If(args.Length > 0, args(0), Path.Combine(Path.GetTempPath(), "DataMapExample"))
        Dim softwareKey As String = If(args.Length > 1, args(1), "ABCD-EFGH-IJKL-MNOP")
        Directory.CreateDirectory(folder)

        ' The list of map files, as an earlier install left it: one file, not (yet) subscribed.
        If Not File.Exists(Path.Combine(folder, "DMGroups.xml")) Then
            Dim groups As New DataMap.DMGroupsDataTable
            groups.AddDMGroupsRow("AutoFill0.xml", "File 0", "", False)
            groups.WriteXml(Path.Combine(folder, "DMGroups.xml"))
        End If

        ' Reads the list, asks the vendor's service which files the key has subscribed, and loads the first file.
        Dim mapper As New DataMapper(folder, softwareKey)
        For Each g As DataMap.DMGroupsRow In mapper.DataMapFile_TB
            Console.WriteLine("Map file " & g.DisplayName & " (" & g.FileName & "): " & If(g.Active, "subscribed", "not subscribed"))
        Next

        ' Rules: keywords (all must be in the memo) -> payee, account, class, customer:job, order, type.
        mapper.DataMap_TB.Clear()
        mapper.DataMap_TB.AddDataMapsRow("ACME,FUEL", "Acme Fuel", "Auto:Fuel", "Admin", "", "1", "Check", "", "False", "", "")
        mapper.DataMap_TB.AddDataMapsRow("OFFICE", "Office Depot", "Office Supplies", "", "", "2", "", "", "False", "", "")
        mapper.DataMap_TB.AddDataMapsRow("RENT", "Landlord LLC", "Rent", "Admin", "Smith:Kitchen", "3", "Check", "", "False", "", "")
        mapper.SaveDataMap()
        Console.WriteLine(mapper.DataMap_TB.Count & " rules saved to " & mapper.CurrentFileName)

        Dim tables As New CommonTables
        Dim trans = tables.BankTransactions
        For Each memo In {"ACME FUEL #12", "OFFICE SUPPLIES ORDER", "OCTOBER RENT", "PAYROLL"}
            Dim row = trans.NewBankTransactionsRow()
            row.Memo = memo
            row.Amount = -100D
            trans.AddBankTransactionsRow(row)
        Next
        mapper.MapTransactions(trans)
        Console.WriteLine("Mapped:")
        For Each row As CommonTables.BankTransactionsRow In trans
            Console.WriteLine("  " & row.Memo.PadRight(22) & " payee=" & row.Payee & "; account=" & row.Account &
                              "; class=" & row("TranClass").ToString & "; type=" & row.TranType & "; job=" & row("CustomerJob").ToString)
        Next

        ' The lists the combos offer.
        Dim payees = tables.ComboDisplay, accts = tables.Accounts, classes = tables.Classes, customers = tables.Customers
        For Each p In {"Acme Fuel", "Office Depot", "Landlord LLC"}
            payees.Rows.Add(0, "", p, p, p, "Vendor", "", "", 0)
        Next
        For Each a In {"1000|Auto:Fuel|Expense", "1100|Office Supplies|Expense", "1200|Rent|Expense", "4000|Sales|Income"}
            Dim f = a.Split("|"c)
            accts.Rows.Add(f(0), f(0), f(1), f(1), f(1), f(2), 0)
        Next
        classes.Rows.Add("1", "Admin", "Admin", "Admin", 0)
        customers.Rows.Add("1", "", "Smith", "Smith:Kitchen", "Smith:Kitchen")

        Dim mapForm As New DataMapperForm(mapper, True, True, True, True, payees, accts, classes, customers)
        mapForm.LoadComboBoxes(payees, accts, classes, customers)
        AddHandler mapForm.DataSaved, Sub() Console.WriteLine("Rules saved: " & mapper.DataMap_TB.Count)
        mapForm.ShowDialog()

        ' The alias dialog hands its values back; the caller makes the rule of them.
        Dim popup As New AliasPopUp(mapper, True, payees, accts, classes, customers, True, True)
        AddHandler popup.DataSaved, Sub()
                                        mapper.DataMap_TB.AddDataMapsRow(popup.Memo, popup.Payee, popup.Account, popup.TranClass, popup.CustomerJob, (mapper.DataMap_TB.Count + 1).ToString, "", "", "False", "", "")
                                        mapper.SaveDataMap()
                                        Console.WriteLine("Alias added: " & popup.Memo & " -> " & popup.Payee)
                                    End Sub
        popup.SetData("PAYROLL", "", "", "")
        popup.ShowDialog()

        Dim files As New DataFilesForm(mapper)
        files.ShowDialog()

        Dim pick As New Dlg_CompanySel(mapper.DataMapFile_TB)
        If pick.ShowDialog() = DialogResult.OK Then Console.WriteLine("Map file picked: group " & pick.GroupID) Else Console.WriteLine("No map file picked.")
    End Sub

End Module
