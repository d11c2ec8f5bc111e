' Lets the user edit the data mapper's mapping table in an Infragistics grid whose Payee, Account,
' CustomerJob and TranClass columns use drop-down combos as editors. The caller builds the form
' once, fills the combos through LoadComboBoxes, and reopens it with ShowForm. Save checks every
' row that is not deleted for keywords, asks the mapper to persist, hides the form and raises
' DataSaved. Cancel and a user close both drop pending edits in the mapper's table and hide the
' same instance rather than disposing it. Each combo's FilterRow handler narrows its list by a
' case-insensitive substring match on the text typed so far.
Imports VelvoTix.CommonClasses.CommonTables
Imports VelvoTix.CommonClasses
Imports Infragistics.Win


Public Class DataMapperForm
    Private p_DataChanged As Boolean
    Private p_DataMap As DataMapper
    Private p_init As Boolean = False
    Private p_binding As BindingSource

    ''' <summary>
    ''' The three display flags are fixed by the constructor. _ShowAccountNbr decides whether
    ''' account numbers are shown and searched in the account and customer combos, and
    ''' _ShowCustomers decides whether the customer combo gets a data source at all.
    ''' </summary>
    Private _ShowAccountNbr As Boolean
    Private _ShowCustomers As Boolean
    Private _ShowClasses As Boolean

    Public Event DataSaved(ByVal sender As Object, ByVal e As System.EventArgs)

    Public Sub New(ByRef iDataMapper As DataMapper, ByVal iShowCustomers As Boolean, ByVal iShowAcctNbr As Boolean, ByVal iShowClasses As Boolean, ByVal iShowTranTypes As Boolean, ByVal iPayees As ComboDisplayDataTable, ByVal iAccts As AccountsDataTable, ByVal iClasses As ClassesDataTable, ByVal iCustomerJobs As CustomersDataTable)

        Logger.log.Debug("Enter:" & Reflection.MethodBase.GetCurrentMethod.Name)

        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        ' Attached after the designer's binding, so the combo editors go on the columns of the mapper's table.
        AddHandler ugDataMap.InitializeLayout, AddressOf ugDataMaps_InitializeLayout
        p_DataMap = iDataMapper

        p_binding = New BindingSource

        _ShowAccountNbr = iShowAcctNbr
        _ShowCustomers = iShowCustomers
        _ShowClasses = iShowClasses

        ' Binding the grid to the mapper's table inside InitializeConfig raises the grid's
        ' InitializeLayout, so the handler attached above must already be in place.
        InitializeConfig()
        ' The form starts with no changes recorded, whatever the binding steps above did.
        p_DataChanged = False
        Logger.log.Debug("Exit:" & Reflection.MethodBase.GetCurrentMethod.Name)
    End Sub


    Private Sub InitializeConfig()
        Logger.log.Debug("Enter:" & Reflection.MethodBase.GetCurrentMethod.Name)
        'set branding colors
        Dim CI As VelvoTix.CommonClasses.Configuration.FIBrandingConfig
        ' The branding values are read as ARGB integers from a configuration file in the
        ' application's directory, so this runs again each time a form is built.
        CI = VelvoTix.CommonClasses.Configuration.ReadFIBrandingConfigFromFile(My.Application.Info.DirectoryPath)
        FormLbl.BackColor = Color.FromArgb(CI.FormLblBGColor)
        FormLbl.ForeColor = Color.FromArgb(CI.FormLblFontColor)
        HelpPanel.BackColor = Color.FromArgb(CI.FormLblBGColor)
        Panel1.BackColor = Color.FromArgb(CI.SectionLblBGColor)
        Lbl_DataMappings.ForeColor = Color.FromArgb(CI.SectionLblFontColor)
        Lbl_FileName.ForeColor = Color.FromArgb(CI.SectionLblFontColor)
        ' The grid edits the mapper's own table and not a copy, so Save and RejectChanges below
        ' act on the same rows the mapper holds.
        ugDataMap.DataSource = p_DataMap.DataMap_TB
        Lbl_FileName.Text = p_DataMap.CurrentFileName
        Logger.log.Debug("Exit:" & Reflection.MethodBase.GetCurrentMethod.Name)
    End Sub
    Private Sub SaveBtn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SaveBtn.Click
        Logger.log.Debug("Enter:" & Reflection.MethodBase.GetCurrentMethod.Name)

        ' p_init stays True only while the keyword check and the save run, and it is reset on both
        ' outcomes.
        p_init = True
        Dim hasBlankKeywords As Boolean = False
        ' Rows are visited by index over the whole table, deleted ones included, because
        ' Rows.Count still counts rows marked for deletion.
        For i As Integer = 0 To p_DataMap.DataMap_TB.Rows.Count - 1
            Dim dataMapRow As DataMap.DataMapsRow
            dataMapRow = p_DataMap.DataMap_TB.Rows(i)
            ' Reading a field of a deleted DataRow throws, and a deleted row will not be saved
            ' anyway, so its keywords are not checked. For example, with three rows where the
            ' deleted one has empty keywords and the other two have text, the save goes ahead.
            If dataMapRow.RowState = DataRowState.Deleted Then
                Continue For
            End If
            If String.IsNullOrEmpty(dataMapRow.Keywords) Then
                hasBlankKeywords = True
            End If
        Next

        ' On failure nothing is saved, the form stays open and the user's edits stay pending.
        If hasBlankKeywords Then
            MsgBox("Keywords are required for each row.  Please delete any blank keyword rows.", MsgBoxStyle.Exclamation, "Error")
            p_init = False
        Else
            ' The form is hidden before DataSaved is raised, so a subscriber sees a form that is
            ' already hidden. The event is raised with Nothing in place of EventArgs.
            p_DataMap.SaveDataMap()
            Me.Hide()
            p_init = False
            RaiseEvent DataSaved(Me, Nothing)
        End If
        Logger.log.Debug("Exit:" & Reflection.MethodBase.GetCurrentMethod.Name)
    End Sub

    Private Sub CancelBtn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CancelBtn.Click
        Logger.log.Debug("Enter:" & Reflection.MethodBase.GetCurrentMethod.Name)
        ' GetChanges returns Nothing when the table has no added, changed or deleted rows, so this
        ' branch runs only when there is something to lose.
        If p_DataMap.DataMap_TB.GetChanges Is Nothing = False Then
            ' Choosing Cancel in the message box leaves the form open with its edits intact.
            If MsgBox("Mappings have changed.  Your changes will be lost.  Do you want to continue?", MsgBoxStyle.OkCancel) = MsgBoxResult.Ok Then
                p_DataMap.DataMap_TB.RejectChanges()
                p_DataChanged = False
                Me.Hide()
            End If
        Else
            ' With no pending changes the reject has nothing to undo, and the form just hides.
            p_DataMap.DataMap_TB.RejectChanges()
            Me.Hide()
        End If
        Logger.log.Debug("Exit:" & Reflection.MethodBase.GetCurrentMethod.Name)
    End Sub

    Private Sub DataMap_DGV_DefaultValuesNeeded(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewRowEventArgs)
        Logger.log.Debug("Enter:" & Reflection.MethodBase.GetCurrentMethod.Name)
        ' A new row's Order is set to its grid index. With four rows already in the grid, the new
        ' row gets index 4 and so takes the next order number.
        With e.Row
            .Cells("Order").Value = e.Row.Index
        End With
        Logger.log.Debug("Exit:" & Reflection.MethodBase.GetCurrentMethod.Name)
    End Sub

    ''' <summary>
    ''' A close by the user is cancelled, so the same instance is hidden and can be shown again. On
    ''' OK pending edits are rejected and the form hides; on Cancel the form stays open and the edits
    ''' stay pending in the mapper's table.
    ''' </summary>
    Private Sub DataMapperForm_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        Logger.log.Debug("Enter:" & Reflection.MethodBase.GetCurrentMethod.Name)
        ' Only a close started by the user is cancelled. A close for any other reason still shows
        ' the prompt below, but then goes ahead.
        If e.CloseReason = CloseReason.UserClosing Then
            e.Cancel = True
        End If
        ' This uses the same check and prompt as CancelBtn_Click, so the close box and the Cancel
        ' button behave alike.
        If p_DataMap.DataMap_TB.GetChanges Is Nothing = False Then
            If MsgBox("Mappings have changed.  Your changes will be lost.  Do you want to continue?", MsgBoxStyle.OkCancel) = MsgBoxResult.Ok Then
                p_DataMap.DataMap_TB.RejectChanges()
                p_DataChanged = False
                Me.Hide()
            End If
        Else
            p_DataMap.DataMap_TB.RejectChanges()
            Me.Hide()
        End If
        Logger.log.Debug("Exit:" & Reflection.MethodBase.GetCurrentMethod.Name)
    End Sub
    ''' <summary>
    ''' This works only after the grid has been bound, because it looks up the TranClass column by
    ''' name in band 0 of the grid's layout.
    ''' </summary>
    Public Sub ShowClasses(ByVal show As Boolean, ByVal iClasses As VelvoTix.CommonClasses.CommonTables.ClassesDataTable)
        Logger.log.Debug("Enter:" & Reflection.MethodBase.GetCurrentMethod.Name)
        If show = True Then
            ugDataMap.DisplayLayout.Bands(0).Columns("TranClass").Hidden = False
            _ShowClasses = show
            ' The class combo is rebound to the list passed in, so a caller can change the class
            ' list each time it shows the column.
            ucbClass.DataSource = iClasses
        Else
            ugDataMap.DisplayLayout.Bands(0).Columns("TranClass").Hidden = True
        End If
        Logger.log.Debug("Exit:" & Reflection.MethodBase.GetCurrentMethod.Name)
    End Sub


    Public Sub ShowForm()
        Logger.log.Debug("Enter:" & Reflection.MethodBase.GetCurrentMethod.Name)
        ' The file name label is read from the mapper again on every show, because the same form
        ' instance is reused across many shows.
        Lbl_FileName.Text = p_DataMap.CurrentFileName
        Show()
        Logger.log.Debug("Exit:" & Reflection.MethodBase.GetCurrentMethod.Name)
    End Sub
    ''' <summary>
    ''' Call this after construction and before the user edits, because the grid's columns use these
    ''' combos as their editors. The classes list may be Nothing and is then skipped. The customer
    ''' list is used only when the form was built with customers shown.
    ''' </summary>
    Public Sub LoadComboBoxes(ByVal iPayees As ComboDisplayDataTable, ByVal iAccts As AccountsDataTable, ByVal iClasses As ClassesDataTable, ByVal iCustomerJobs As CustomersDataTable)
        Logger.log.Debug("Enter:" & Reflection.MethodBase.GetCurrentMethod.Name)
        ' col keeps the next visible position, so the columns that stay shown are packed from the
        ' left in a set order.
        Dim col As Integer = 0

        If iClasses IsNot Nothing Then
            ucbClass.DataSource = iClasses
            ucbClass.DisplayLayout.Bands(0).ColHeadersVisible = False
            ' Each combo shows its FullName value in the cell, yet the FullName column is hidden
            ' in the drop-down list, where the display name and other columns are shown.
            ucbClass.DisplayMember = "Fullname"

            ucbClass.DisplayLayout.Bands(0).Columns("ID").Width = 200
            ucbClass.DisplayLayout.Bands(0).Columns("ID").Hidden = True
            ucbClass.DisplayLayout.Bands(0).Columns("FullName").Hidden = True
            ucbClass.DisplayLayout.Bands(0).Columns("SubLevel").Hidden = True
            ucbClass.DisplayLayout.Bands(0).Columns("Name").Hidden = True
            ucbClass.DisplayLayout.Bands(0).Layout.AutoFitStyle = Infragistics.Win.UltraWinGrid.AutoFitStyle.ResizeAllColumns
        End If

        ucbAccount.DataSource = iAccts
        ucbAccount.DisplayLayout.Bands(0).ColHeadersVisible = False
        ucbAccount.DisplayMember = "Fullname"

        ucbAccount.DisplayLayout.Bands(0).Columns("ID").Hidden = True
        col = 0
        ' With account numbers shown, the account drop-down reads AccountNumber at 0, DisplayName
        ' at 1 and AcctType at 2. Without them, DisplayName is at 0 and AcctType at 1.
        If _ShowAccountNbr = False Then
            ucbAccount.DisplayLayout.Bands(0).Columns("AccountNumber").Hidden = True
        Else
            ucbAccount.DisplayLayout.Bands(0).Columns("AccountNumber").Width = 50
            ucbAccount.DisplayLayout.Bands(0).Columns("AccountNumber").Header.VisiblePosition = col
            col += 1
        End If
        ucbAccount.DisplayLayout.Bands(0).Columns("Name").Hidden = True
        ucbAccount.DisplayLayout.Bands(0).Columns("ID").Hidden = True
        ucbAccount.DisplayLayout.Bands(0).Columns("FullName").Hidden = True
        ucbAccount.DisplayLayout.Bands(0).Columns("SubLevel").Hidden = True
        ucbAccount.DisplayLayout.Bands(0).Columns("DisplayName").Header.VisiblePosition = col
        ucbAccount.DisplayLayout.Bands(0).Columns("DisplayName").Width = 200
        col += 1

        ucbAccount.DisplayLayout.Bands(0).Columns("AcctType").Width = 100
        ucbAccount.DisplayLayout.Bands(0).Columns("AcctType").Header.VisiblePosition = col
        col += 1

        ucbPayee.DataSource = iPayees
        ucbPayee.DisplayMember = "Fullname"
        ucbPayee.DisplayLayout.Bands(0).ColHeadersVisible = False
        ucbPayee.DisplayLayout.Bands(0).Columns("SortOrder").Hidden = True
        ucbPayee.DisplayLayout.Bands(0).Columns("FullName").Hidden = True
        ucbPayee.DisplayLayout.Bands(0).Columns("SubLevel").Hidden = True
        ucbPayee.DisplayLayout.Bands(0).Columns("DataType").Width = 100
        ucbPayee.DisplayLayout.Bands(0).Columns("DisplayName").Width = 200
        ucbPayee.DisplayLayout.Bands(0).HeaderVisible = False
        ' When customers are off, the customer combo keeps whatever data source it already had.
        If _ShowCustomers = True Then
            ucbCustomerJob.DataSource = iCustomerJobs
            ucbCustomerJob.DisplayLayout.Bands(0).ColHeadersVisible = False
            ucbCustomerJob.DisplayLayout.Bands(0).Columns("ID").Hidden = True
            ucbCustomerJob.DisplayLayout.Bands(0).Columns("Name").Hidden = True
            ucbCustomerJob.DisplayLayout.Bands(0).Columns("FullName").Hidden = True
            ucbCustomerJob.DisplayLayout.Bands(0).Columns("SubLevel").Hidden = True
            ucbCustomerJob.DisplayLayout.Bands(0).Columns("Company").Hidden = True
            ucbCustomerJob.DisplayLayout.Bands(0).Columns("Phone").Hidden = True
            ucbCustomerJob.DisplayLayout.Bands(0).Columns("Email").Hidden = True
            ucbCustomerJob.DisplayLayout.Bands(0).Columns("BillAddr1").Hidden = True
            ucbCustomerJob.DisplayLayout.Bands(0).Columns("BillAddr2").Hidden = True
            ucbCustomerJob.DisplayLayout.Bands(0).Columns("BillCity").Hidden = True
            ucbCustomerJob.DisplayLayout.Bands(0).Columns("BillState").Hidden = True
            ucbCustomerJob.DisplayLayout.Bands(0).Columns("BillPostalCode").Hidden = True
            ucbCustomerJob.DisplayLayout.Bands(0).Columns("Country").Hidden = True
            ucbCustomerJob.DisplayLayout.Bands(0).HeaderVisible = False

            ' col restarts at 0 because visible positions count within each combo's own band.
            col = 0
            If _ShowAccountNbr = False Then
                ucbCustomerJob.DisplayLayout.Bands(0).Columns("AccountNumber").Hidden = True
            Else
                ucbCustomerJob.DisplayLayout.Bands(0).Columns("AccountNumber").Header.VisiblePosition = col
                ucbCustomerJob.DisplayLayout.Bands(0).Columns("AccountNumber").Width = 50
                col += 1
            End If
            ucbCustomerJob.DisplayLayout.Bands(0).Columns("DisplayName").Header.VisiblePosition = col
            ucbCustomerJob.DisplayLayout.Bands(0).Columns("DisplayName").Width = 200
            col += 1
        End If
        Logger.log.Debug("Exit:" & Reflection.MethodBase.GetCurrentMethod.Name)
    End Sub

    ''' <summary>
    ''' SuggestAppend lets the user type into the cell and have it completed from the combo's list.
    ''' The value written back to the cell is whatever the combo hands the grid.
    ''' </summary>
    Private Sub ugDataMaps_InitializeLayout(ByVal sender As Object, ByVal e As Infragistics.Win.UltraWinGrid.InitializeLayoutEventArgs)
        Logger.log.Debug("Exit:" & Reflection.MethodBase.GetCurrentMethod.Name)

        'Payees
        e.Layout.Bands(0).Columns("Payee").AutoCompleteMode = Infragistics.Win.AutoCompleteMode.SuggestAppend
        e.Layout.Bands(0).Columns("Payee").EditorComponent = ucbPayee

        'Accounts
        e.Layout.Bands(0).Columns("Account").AutoCompleteMode = Infragistics.Win.AutoCompleteMode.SuggestAppend
        e.Layout.Bands(0).Columns("Account").EditorComponent = ucbAccount

        'Customer/Jobs
        e.Layout.Bands(0).Columns("CustomerJob").AutoCompleteMode = Infragistics.Win.AutoCompleteMode.SuggestAppend
        e.Layout.Bands(0).Columns("CustomerJob").EditorComponent = ucbCustomerJob

        'Classes
        e.Layout.Bands(0).Columns("TranClass").AutoCompleteMode = Infragistics.Win.AutoCompleteMode.SuggestAppend
        e.Layout.Bands(0).Columns("TranClass").EditorComponent = ucbClass
        Logger.log.Debug("Exit:" & Reflection.MethodBase.GetCurrentMethod.Name)

    End Sub


    ''' <summary>
    ''' The rule is the same in all four FilterRow handlers: a row stays in the list when its
    ''' FullName holds the typed text anywhere, ignoring case. For example, "off" keeps
    ''' "Expenses:Office" and drops "Sales". Empty text keeps every row, because Contains of an
    ''' empty string is always True.
    ''' </summary>
    Private Sub uddPayee_FilterRow(ByVal sender As Object, ByVal e As Infragistics.Win.UltraWinGrid.FilterRowEventArgs) Handles ucbPayee.FilterRow
        Logger.log.Debug("Enter:" & Reflection.MethodBase.GetCurrentMethod.Name)
        '==============================
        'Only allow to filter on full name
        '==============================
        If e.Row.Cells("FullName").Value.ToString.ToUpper.Contains(ucbPayee.Text.ToUpper) Then
            e.RowFilteredOut = False
        Else
            e.RowFilteredOut = True
        End If
        Logger.log.Debug("Exit:" & Reflection.MethodBase.GetCurrentMethod.Name)
    End Sub

    Private Sub ucbAccount_FilterRow(ByVal sender As Object, ByVal e As Infragistics.Win.UltraWinGrid.FilterRowEventArgs) Handles ucbAccount.FilterRow
        Logger.log.Debug("Enter:" & Reflection.MethodBase.GetCurrentMethod.Name)
        '==============================
        'Only allow to filter on full name
        '==============================
        If _ShowAccountNbr = True Then
            ' With account numbers shown, a row also stays when its AccountNumber holds the typed
            ' text. Typing "40" keeps account number 4010 even if its name has no "40". Or does
            ' not short-circuit, so both cells are read for every row.
            If e.Row.Cells("FullName").Value.ToString.ToUpper.Contains(ucbAccount.Text.ToUpper) Or e.Row.Cells("AccountNumber").Value.ToString.ToUpper.Contains(ucbAccount.Text.ToUpper) Then
                e.RowFilteredOut = False
            Else
                e.RowFilteredOut = True
            End If
        Else
            If e.Row.Cells("FullName").Value.ToString.ToUpper.Contains(ucbAccount.Text.ToUpper) Then
                e.RowFilteredOut = False
            Else
                e.RowFilteredOut = True
            End If
        End If
        Logger.log.Debug("Exit:" & Reflection.MethodBase.GetCurrentMethod.Name)
    End Sub
    ''' <summary>
    ''' Classes have no account numbers, so only FullName is matched.
    ''' </summary>
    Private Sub ucbClass_FilterRow(ByVal sender As Object, ByVal e As Infragistics.Win.UltraWinGrid.FilterRowEventArgs) Handles ucbClass.FilterRow
        Logger.log.Debug("Enter:" & Reflection.MethodBase.GetCurrentMethod.Name)
        '==============================
        'Only allow to filter on full name
        '==============================

        If e.Row.Cells("FullName").Value.ToString.ToUpper.Contains(ucbClass.Text.ToUpper) Then
            e.RowFilteredOut = False
        Else
            e.RowFilteredOut = True
        End If
        Logger.log.Debug("Exit:" & Reflection.MethodBase.GetCurrentMethod.Name)
    End Sub
    ''' <summary>
    ''' This mirrors the account filter, matching on AccountNumber as well as FullName only when
    ''' account numbers are shown.
    ''' </summary>
    Private Sub ucbCustomersJobs_FilterRow(ByVal sender As Object, ByVal e As Infragistics.Win.UltraWinGrid.FilterRowEventArgs) Handles ucbCustomerJob.FilterRow
        Logger.log.Debug("Enter:" & Reflection.MethodBase.GetCurrentMethod.Name)
        '==============================
        'Only allow to filter on full name
        '==============================

        If _ShowAccountNbr = True Then
            If e.Row.Cells("FullName").Value.ToString.ToUpper.Contains(ucbCustomerJob.Text.ToUpper) Or e.Row.Cells("AccountNumber").Value.ToString.ToUpper.Contains(ucbCustomerJob.Text.ToUpper) Then
                e.RowFilteredOut = False
            Else
                e.RowFilteredOut = True
            End If
        Else
            If e.Row.Cells("FullName").Value.ToString.ToUpper.Contains(ucbCustomerJob.Text.ToUpper) Then
                e.RowFilteredOut = False
            Else
                e.RowFilteredOut = True
            End If
        End If
        Logger.log.Debug("Exit:" & Reflection.MethodBase.GetCurrentMethod.Name)
    End Sub

    Private Sub ugDataMap_InitializeLayout(ByVal sender As Object, ByVal e As Infragistics.Win.UltraWinGrid.InitializeLayoutEventArgs)
        Logger.log.Debug("Enter:" & Reflection.MethodBase.GetCurrentMethod.Name)
        Dim ua, ub As Boolean

    End Sub
End Class
