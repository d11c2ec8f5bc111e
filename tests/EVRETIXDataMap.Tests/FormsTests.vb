''' <summary>
''' Checks the map-file and rule forms, all driven by one DataMapper. The mapper is built on a temp
''' folder listing two map files, only the first Active. The tests check that the files grid shows
''' both entries and that an edited description reaches DMGroups.xml when Save closes the form. They
''' also check that the rule grid's Payee and Account columns edit through the form's own combos,
''' and that closing the rule form only hides it, so ShowForm can open it again. Each form is
''' disposed by Using, and Dispose deletes the folder.
''' </summary>
Public Class FormsTests
    Implements IDisposable

    Private ReadOnly _folder As String = Path.Combine(Path.GetTempPath(), "DataMapTests", Guid.NewGuid().ToString("N"))
    Private ReadOnly _mapper As DataMapper

    Public Sub New()
        Directory.CreateDirectory(_folder)
        Dim groups As New DataMap.DMGroupsDataTable
        groups.AddDMGroupsRow("AutoFill0.xml", "File 0", "", True)
        groups.AddDMGroupsRow("AutoFill1.xml", "File 1", "", False)
        groups.WriteXml(Path.Combine(_folder, "DMGroups.xml"))
        _mapper = New DataMapper(_folder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(_folder, True)
    End Sub

    <Fact>
    Public Sub TheFilesFormListsTheMappersFiles()
        Using form As New DataFilesForm(_mapper)
            Assert.Equal(2, form.DGV_MappingFiles.Rows.Count)
        End Using
    End Sub

    <Fact>
    Public Sub TheFilesFormsSaveWritesAChangedDescriptionAndCloses()
        Using form As New DataFilesForm(_mapper)
            ' The form is shown first, so Visible being False afterwards proves that Save closed
            ' it.
            form.Show()
            form.DGV_MappingFiles.Rows(0).Cells("Description").Value = "Fuel and rent"
            form.SaveBtn.PerformClick()
            Assert.False(form.Visible)
        End Using
        ' The file is read after the form is disposed; it holds whatever Save wrote.
        Assert.Contains("Fuel and rent", File.ReadAllText(Path.Combine(_folder, "DMGroups.xml")))
    End Sub

    <Fact>
    Public Sub TheRuleGridEditsPayeesAndAccountsWithTheCombos()
        Dim tables As New CommonTables
        ' Empty CommonTables tables are enough to build the combos being checked.
        Using form As New DataMapperForm(_mapper, True, True, True, True, tables.ComboDisplay, tables.Accounts, tables.Classes, tables.Customers)
            Dim columns = form.ugDataMap.DisplayLayout.Bands(0).Columns
            Assert.Same(form.ucbPayee, columns("Payee").EditorComponent)
            Assert.Same(form.ucbAccount, columns("Account").EditorComponent)
        End Using
    End Sub

    <Fact>
    Public Sub ClosingTheRuleFormHidesItSoItCanBeShownAgain()
        Dim tables As New CommonTables
        Using form As New DataMapperForm(_mapper, True, True, True, True, tables.ComboDisplay, tables.Accounts, tables.Classes, tables.Customers)
            form.ShowForm()
            ' ShowForm can succeed after Close only because closing hides the form rather than
            ' disposing it.
            form.Close()
            Assert.False(form.Visible)
            form.ShowForm()
            Assert.True(form.Visible)
        End Using
    End Sub

End Class
