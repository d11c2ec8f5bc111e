' Lets the user define an alias, which pairs a memo "contains" text with a payee, account, class
' and/or customer-job picked from dropdown grids. The constructor stores the display flags, binds
' and lays out the dropdowns from tables the caller supplies, and then applies branding colors. A
' save copies the control texts into public fields and raises DataSaved, so a handler reads the
' values from the sender. The save button then clears the dropdowns and hides the form, while the
' other button saves and leaves the form open. Each dropdown's FilterRow handler keeps the rows
' that match the typed text, ignoring case.
Imports VelvoTix.CommonClasses
Imports VelvoTix.CommonClasses.CommonTables
Imports Infragistics.Win.UltraWinGrid
Public Class AliasPopUp
    ''' <summary>
    ''' Raised with Nothing as the event args, so handlers must read Memo, Payee, Account, TranClass
    ''' and CustomerJob from the sender.
    ''' </summary>
    Public Event DataSaved(ByVal sender As Object, ByVal e As EventArgs)
    Public Sub New(ByRef iDataMapper As DataMapper, ByVal iShowClasses As Boolean, ByVal iPayees As ComboDisplayDataTable, ByVal iAccts As AccountsDataTable, ByVal iClasses As ClassesDataTable, ByVal iCustomersJobs As CustomersDataTable, ByVal iShowAccounts As Boolean, ByVal iShowCustomers As Boolean)
        ' This call is required by the Windows Form Designer.
        Logger.log.Debug("Enter:" & System.Reflection.MethodInfo.GetCurrentMethod.name)
        InitializeComponent()
        ' The flags are set before LoadComboBoxes runs, because it reads ShowAccountNbr and
        ' ShowJobs to choose which columns to show and whether the customer-job dropdown is
        ' enabled.
        ShowAccountNbr = iShowAccounts
        ShowClass = iShowClasses
        ShowJobs = iShowCustomers

        ' Only the class table is checked for Nothing here; the account and payee dropdowns are
        ' always bound and laid out.
        LoadComboBoxes(iPayees, iAccts, iClasses, iCustomersJobs)
        IniatializeConfig()
        Logger.log.Debug("Exit:" & System.Reflection.MethodInfo.GetCurrentMethod.name)
    End Sub
    Private Sub IniatializeConfig()
        Logger.log.Debug("Enter:" & System.Reflection.MethodInfo.GetCurrentMethod.name)
        ' Branding is read from the application's folder, and its colors are stored as ARGB
        ' integers, which Color.FromArgb converts.
        Dim brandingConfig As Configuration.FIBrandingConfig = Configuration.ReadFIBrandingConfigFromFile(My.Application.Info.DirectoryPath)
        FormLbl.BackColor = Color.FromArgb(brandingConfig.FormLblBGColor)
        FormLbl.ForeColor = Color.FromArgb(brandingConfig.FormLblFontColor)
        Logger.log.Debug("Exit:" & System.Reflection.MethodInfo.GetCurrentMethod.name)
    End Sub
    Private Sub SaveBtn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SaveBtn.Click
        Logger.log.Debug("Enter:" & System.Reflection.MethodInfo.GetCurrentMethod.name)
        ' SaveAlias sets mSaved; on a failed check the form stays open with the user's entries
        ' intact so they can be corrected.
        SaveAlias()
        If Not mSaved Then Exit Sub

        ' Clearing after a successful save means the hidden form comes back with empty dropdowns;
        ' the memo box is not cleared.
        ucbAccount.Text = ""
        ucbClass.Text = ""
        ucbCustomerJob.Text = ""
        ucbPayee.Text = ""
        ' Hide keeps the instance, its bound dropdowns and the saved fields available for reuse.
        Me.Hide()
        Logger.log.Debug("Exit:" & System.Reflection.MethodInfo.GetCurrentMethod.name)

    End Sub
    Private Sub SaveAlias()
        Logger.log.Debug("Enter:" & System.Reflection.MethodInfo.GetCurrentMethod.name)
        Dim iCompare As String
        Dim iValueCorrect As Boolean = False
        ' Reset first so that an early exit on a failed check reports "not saved" to
        ' SaveBtn_Click.
        mSaved = False
        ' A memo is required, e.g. an empty memo shows this message and nothing is stored.
        If tbmemo.Text = "" Then
            MsgBox("You must enter something in the contains field.", MsgBoxStyle.Exclamation)
            Exit Sub

        End If
        ' At least one of the four targets must be filled, e.g. memo "FUEL" with only a payee
        ' passes; ShowClass is not consulted here.
        If ucbAccount.Text = "" And
                ucbClass.Text = "" And
                ucbCustomerJob.Text = "" And
                ucbPayee.Text = "" Then
            MsgBox("At least one field must be set to save an alias.", MsgBoxStyle.Exclamation, "Missing Required Data")
            Exit Sub
        End If
        iCompare = "Contains"
        ' The fields take each control's displayed text, not an ID from the bound row.
        Me.Memo = tbmemo.Text
        Me.TranClass = ucbClass.Text
        Me.Account = ucbAccount.Text
        Me.Payee = ucbPayee.Text
        Me.CustomerJob = ucbCustomerJob.Text
        mSaved = True
        ' Raised before SaveBtn_Click clears the controls, so handlers see the entered values in
        ' both the fields and the controls.
        RaiseEvent DataSaved(Me, Nothing)
        Logger.log.Debug("Exit:" & System.Reflection.MethodInfo.GetCurrentMethod.name)
    End Sub
    Public Sub LoadComboBoxes(ByVal iPayees As ComboDisplayDataTable, ByVal iAccts As AccountsDataTable, ByVal iClasses As ClassesDataTable, ByVal iCustomerJobs As CustomersDataTable)
        Logger.log.Debug("Enter:" & System.Reflection.MethodInfo.GetCurrentMethod.name)
        ' colpos is the next visible column slot: with account numbers shown, AccountNumber is 0,
        ' DisplayName 1 and AcctType 2; without them, DisplayName is 0 and AcctType 1.
        Dim colpos As Integer = 0
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''  class combobox
        If iClasses IsNot Nothing Then
            ucbClass.DataSource = iClasses
            ucbClass.DisplayLayout.Bands(0).ColHeadersVisible = False
            ' The edit text comes from the full-name member, while that column is hidden in the
            ' dropdown list below.
            ucbClass.DisplayMember = "Fullname"

            ucbClass.DisplayLayout.Bands(0).Columns("ID").Width = 200
            ucbClass.DisplayLayout.Bands(0).Columns("ID").Hidden = True
            ucbClass.DisplayLayout.Bands(0).Columns("FullName").Hidden = True
            ucbClass.DisplayLayout.Bands(0).Columns("SubLevel").Hidden = True
            ucbClass.DisplayLayout.Bands(0).Columns("Name").Hidden = True
            ' Resizes the remaining visible columns to fit the dropdown width.
            ucbClass.DisplayLayout.Bands(0).Layout.AutoFitStyle = AutoFitStyle.ResizeAllColumns
        End If

        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''account combobox
        ucbAccount.DataSource = iAccts
        ucbAccount.DisplayLayout.Bands(0).ColHeadersVisible = False
        ucbAccount.DisplayMember = "Fullname"
        ucbAccount.DisplayLayout.Bands(0).Columns("ID").Hidden = True
        colpos = 0
        If ShowAccountNbr = False Then


            ucbAccount.DisplayLayout.Bands(0).Columns("AccountNumber").Hidden = True
        Else
            ucbAccount.DisplayLayout.Bands(0).Columns("AccountNumber").Width = 50
            ucbAccount.DisplayLayout.Bands(0).Columns("AccountNumber").Header.VisiblePosition = colpos
            colpos += 1
        End If
        ucbAccount.DisplayLayout.Bands(0).Columns("Name").Hidden = True
        ucbAccount.DisplayLayout.Bands(0).Columns("ID").Hidden = True
        ucbAccount.DisplayLayout.Bands(0).Columns("FullName").Hidden = True
        ucbAccount.DisplayLayout.Bands(0).Columns("SubLevel").Hidden = True
        ucbAccount.DisplayLayout.Bands(0).Columns("DisplayName").Header.VisiblePosition = colpos
        ucbAccount.DisplayLayout.Bands(0).Columns("DisplayName").Width = 200
        colpos += 1
        ucbAccount.DisplayLayout.Bands(0).Columns("AcctType").Width = 100
        ucbAccount.DisplayLayout.Bands(0).Columns("AcctType").Header.VisiblePosition = colpos
        colpos += 1
        '''''''''''''''''''''''''''''''''''''''''''''''''payee combobox
        ucbPayee.DataSource = iPayees
        ucbPayee.DisplayMember = "Fullname"
        ucbPayee.DisplayLayout.Bands(0).ColHeadersVisible = False
        ucbPayee.DisplayLayout.Bands(0).Columns("SortOrder").Hidden = True
        ucbPayee.DisplayLayout.Bands(0).Columns("FullName").Hidden = True
        ucbPayee.DisplayLayout.Bands(0).Columns("SubLevel").Hidden = True
        ucbPayee.DisplayLayout.Bands(0).Columns("DataType").Width = 100
        ucbPayee.DisplayLayout.Bands(0).Columns("DisplayName").Width = 200
        ucbPayee.DisplayLayout.Bands(0).HeaderVisible = False
        ' When jobs are off, this dropdown stays unbound and disabled, so CustomerJob saves as
        ' whatever text it already holds.
        If ShowJobs Then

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
            ' Restarted because this grid orders its own columns independently of the account
            ' grid.
            colpos = 0
            If ShowAccountNbr = False Then


                ucbCustomerJob.DisplayLayout.Bands(0).Columns("AccountNumber").Hidden = True
            Else
                ucbCustomerJob.DisplayLayout.Bands(0).Columns("AccountNumber").Header.VisiblePosition = colpos
                ucbCustomerJob.DisplayLayout.Bands(0).Columns("AccountNumber").Width = 50
                colpos += 1
            End If

            ucbCustomerJob.DisplayLayout.Bands(0).Columns("DisplayName").Header.VisiblePosition = colpos
            ucbCustomerJob.DisplayLayout.Bands(0).Columns("DisplayName").Width = 200
            colpos += 1
        Else
            ucbCustomerJob.Enabled = False
        End If
        Logger.log.Debug("Exit:" & System.Reflection.MethodInfo.GetCurrentMethod.name)
    End Sub
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AnotherBtn.Click
        Logger.log.Debug("Exit:" & System.Reflection.MethodInfo.GetCurrentMethod.name)
        ' Saves without clearing or hiding, so several aliases can be entered in turn; DataSaved
        ' fires once for each successful save.
        SaveAlias()
    End Sub
    Private Sub CancelBtn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CancelBtn.Click
        ' Hides without saving; mSaved and the output fields keep the values from any earlier
        ' save.
        Me.Hide()
    End Sub
    Private Sub uddPayee_FilterRow(ByVal sender As Object, ByVal e As Infragistics.Win.UltraWinGrid.FilterRowEventArgs) Handles ucbPayee.FilterRow
        Logger.log.Debug("Enter:" & System.Reflection.MethodInfo.GetCurrentMethod.name)
        ' Runs per row: a row stays visible if FullName contains the typed text in any case, e.g.
        ' "gas" keeps "Utilities:Gas"; empty text keeps every row, since any string contains "".
        If e.Row.Cells("FullName").Value.ToString.ToUpper.Contains(ucbPayee.Text.ToUpper) Then
            e.RowFilteredOut = False
        Else
            e.RowFilteredOut = True
        End If
        Logger.log.Debug("Exit:" & System.Reflection.MethodInfo.GetCurrentMethod.name)
    End Sub
    Private Sub ucbAccount_FilterRow(ByVal sender As Object, ByVal e As Infragistics.Win.UltraWinGrid.FilterRowEventArgs) Handles ucbAccount.FilterRow
        Logger.log.Debug("Enter:" & System.Reflection.MethodInfo.GetCurrentMethod.name)
        ' With account numbers shown, a row also matches on its AccountNumber, e.g. typing "4010"
        ' keeps an account whose number contains it even if its name does not.
        If ShowAccountNbr Then
            If e.Row.Cells("FullName").Value.ToString.ToUpper.Contains(ucbAccount.Text.ToUpper) Or
                e.Row.Cells("AccountNumber").Value.ToString.ToUpper.Contains(ucbAccount.Text.ToUpper) Then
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

        Logger.log.Debug("Exit:" & System.Reflection.MethodInfo.GetCurrentMethod.name)
    End Sub
    Private Sub ucbClass_FilterRow(ByVal sender As Object, ByVal e As Infragistics.Win.UltraWinGrid.FilterRowEventArgs) Handles ucbClass.FilterRow
        Logger.log.Debug("Enter:" & System.Reflection.MethodInfo.GetCurrentMethod.name)
        ' Same case-insensitive FullName match as the payee filter.
        If e.Row.Cells("FullName").Value.ToString.ToUpper.Contains(ucbClass.Text.ToUpper) Then
            e.RowFilteredOut = False
        Else
            e.RowFilteredOut = True
        End If
        Logger.log.Debug("Exit:" & System.Reflection.MethodInfo.GetCurrentMethod.name)
    End Sub
    Private Sub ucbCustomersJobs_FilterRow(ByVal sender As Object, ByVal e As Infragistics.Win.UltraWinGrid.FilterRowEventArgs) Handles ucbCustomerJob.FilterRow
        Logger.log.Debug("Enter:" & System.Reflection.MethodInfo.GetCurrentMethod.name)
        ' Same rule as the account filter: FullName, plus AccountNumber when numbers are shown.
        If ShowAccountNbr Then
            If e.Row.Cells("FullName").Value.ToString.ToUpper.Contains(ucbCustomerJob.Text.ToUpper) Or
                e.Row.Cells("AccountNumber").Value.ToString.ToUpper.Contains(ucbCustomerJob.Text.ToUpper) Then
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

        Logger.log.Debug("Exit:" & System.Reflection.MethodInfo.GetCurrentMethod.name)

    End Sub
    ''' <summary>
    ''' Prefills memo, payee, account and class for editing; the customer-job text is left as it is.
    ''' </summary>
    Public Sub SetData(ByVal memo As String, ByVal payee As String, ByVal account As String, ByVal tranclass As String)
        Logger.log.Debug("Exit:" & System.Reflection.MethodInfo.GetCurrentMethod.name)
        tbmemo.Text = memo
        ucbPayee.Text = payee
        ucbAccount.Text = account
        ucbClass.Text = tranclass
        Logger.log.Debug("Exit:" & System.Reflection.MethodInfo.GetCurrentMethod.name)
    End Sub
    ''' <summary>
    ''' ShowAccountNbr is also read at filter time, so changing it after construction changes
    ''' matching but not the column layout already applied.
    ''' </summary>
    Public ShowAccountNbr As Boolean
    Public ShowClass As Boolean
    Public ShowJobs As Boolean
    ''' <summary>
    ''' The output fields are written only when SaveAlias passes its checks.
    ''' </summary>
    Public Account As String
    Public Payee As String
    Public Memo As String
    Public TranClass As String
    Public CustomerJob As String
    ''' <summary>
    ''' Result of the last SaveAlias call, read by SaveBtn_Click to decide whether to clear and
    ''' hide.
    ''' </summary>
    Private mSaved As Boolean


End Class
