' Lists the checks in the shared AcctTransactions table in a grid, lets the user tick which to
' send, and writes them as positive pay files, one per account. InitializeData binds a sorted view
' and ticks rows, and AfterCellUpdate and AfterRowFilterChanged keep the total and the issued and
' voided counters in step with the Export column. btnExport_Click groups ticked rows by account
' preference, builds lines with CreateCSVRow or CreateFixedRow, adds a header and trailer with
' AddHeaderAndTrailer, and sends through ExportToFile or ExportToFTPs. AddToExports records each
' written or ignored check in ExportedChecks, which is saved and later searched for the dates of
' voided checks.
Imports System.Text
Imports Infragistics.Win.UltraWinGrid
Imports Infragistics.Win
Imports BankAccount.TranMappings
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports eZPositivePay.PostivePayData
Imports VelvoTix.CommonClasses

Public Class fmPositivePayReview

    ''' <summary>
    ''' Count of rows whose status matches 'Void', set by LoadChecks when it rebuilds the view.
    ''' </summary>
    Dim VoidedCheckNumber As Integer
    ''' <summary>
    ''' Count of rows whose status matches 'Issued', set by LoadChecks alongside VoidedCheckNumber.
    ''' </summary>
    Dim IssuedCheckNumber As Integer
    Dim _dvImportTrans As DataView
    Private _BankAccount As String
    ''' <summary>
    ''' View over AcctTransactions bound to ugCheckData. SetRowFilter sets its RowFilter, which
    ''' decides which checks the grid lists. btnExport_Click and the ignore handler clear that
    ''' filter for a while so that every row is reached.
    ''' </summary>
    Private _dvAcctTrans As DataView
    ''' <summary>
    ''' When False, closing the form exits the whole application. FormClosed resets it to False when
    ''' it is True.
    ''' </summary>
    Private GNewFile As Boolean
    Private _ugImportTransMouseCell As UltraGridCell
    ''' <summary>
    ''' LoadChecks rebuilds and rebinds the view only once this is True. InitializeData lowers it
    ''' while binding and raises it after the totals are computed.
    ''' </summary>
    Private _InitComplete As Boolean = False
    ''' <summary>
    ''' Sum of the amounts of ticked rows, shown in lblAmountTotal. InitializeData seeds it from the
    ''' listed rows, and AfterCellUpdate adds or subtracts one row's amount for each Export change.
    ''' AfterRowFilterChanged recounts it from scratch.
    ''' </summary>
    Private _totalAmount As Decimal = 0
    Private _isExportInProgress As Boolean = False
    ''' <summary>
    ''' Toggled by the Show/Hide Exported menu item. Together with _showIgnored it picks one of four
    ''' row filters in SetRowFilter.
    ''' </summary>
    Private _showExported As Boolean = False
    Private _showIgnored As Boolean = False
    ''' <summary>
    ''' Account name for the heading: the preference row's Name when one account was chosen,
    ''' otherwise 'All Accounts'.
    ''' </summary>
    Private _AccountName As String = String.Empty

    ''' <summary>
    ''' Leaves _InitComplete False, so until InitializeData finishes, LoadChecks only refreshes
    ''' labels and ticks rows.
    ''' </summary>
    Sub New()

        InitializeComponent()
        InitializeConfig()
        _InitComplete = False
        GNewFile = False

    End Sub
    ''' <summary>
    ''' Takes the account name for the heading and seeds the counter labels from the global match
    ''' and transaction counts. Any failure here shows a message and ends the application.
    ''' </summary>
    Sub New(iQBAcctName As String)

        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        InitializeConfig()
        lblQBAcct.Text = "Checks Issued for " & iQBAcctName
        _BankAccount = iQBAcctName
        Try
            lblVoidedCheckNumber.Text = GMatchNbr
            lblIssuedChecksNumber.Text = GTransactionNbr
            lblVoidedCheckNumber.Text = GMatchNbr

            _InitComplete = True
        Catch ex As Exception
            MsgBox("File Import Error" & Chr(13) & "Reason: " & ex.Message, MsgBoxStyle.Exclamation, "Error Message")
            Application.Exit()
        End Try

    End Sub

    ''' <summary>
    ''' Applies the settings that do not depend on loaded data: window title, toolbar colours,
    ''' summary label heights, the date range labels and the purchase menu item.
    ''' </summary>
    Private Sub InitializeConfig()

        Text = AppConfig.GPPImpConfig.ServiceName & " - " & My.Application.Info.Version.Major.ToString & "." & My.Application.Info.Version.Minor.ToString & "." & My.Application.Info.Version.Build.ToString & "." & My.Application.Info.Version.Revision.ToString

        'set backcolor
        tsMain.BackColor = System.Drawing.Color.FromArgb(AppConfig.GFIConfig.FormLblBGColor)
        tsMain.ForeColor = System.Drawing.Color.FromArgb(AppConfig.GFIConfig.FormLblFontColor)
        tsLabel.BackColor = System.Drawing.Color.FromArgb(AppConfig.GFIConfig.FormLblBGColor)
        tsLabel.ForeColor = System.Drawing.Color.FromArgb(AppConfig.GFIConfig.FormLblFontColor)
        ' Mono draws no text in a label whose line only just fits (the summary's 16 px labels at 10.2 pt).
        For Each summaryLabel As Control In tlpSummary.Controls : summaryLabel.Height = Math.Max(summaryLabel.Height, summaryLabel.Font.Height + 2) : Next

        ' A start date on or before the cutoff literal counts as unset, and both date labels then
        ' show N/A.
        If GStartDate > #1/1/2010# Then
            lblStartDate.Text = GStartDate.ToShortDateString
            lblEndDate.Text = GEndDate.ToShortDateString
        Else
            lblStartDate.Text = "N/A"
            lblEndDate.Text = "N/A"
        End If

        ' The purchase item is shown only in demo mode, and only when the configuration also
        ' enables the button.
        If ShowDemo And AppConfig.GPPImpConfig.PurchaseButton Then
            tsmiPurchase.Visible = True
        Else
            tsmiPurchase.Visible = False
        End If
    End Sub
    ''' <summary>
    ''' Loads the grid for the current account selection and resets the screen state. Errors are
    ''' shown in a message box and then rethrown to the caller.
    ''' </summary>
    Sub InitializeData()
        Logger.log.Info("Entering fmPositivePayeReview InitializeData")
        Dim appRowFilter As New DataView(AccountPreferences)
        ' A positive GConfigFileID selects one preference row by Id. The filter is expected to
        ' find that row, because row 0 is read without checking the count.
        If GConfigFileID > 0 Then 'User selected one account
            appRowFilter.RowFilter = $"Id={GConfigFileID}"
            _AccountName = appRowFilter(0).Item("Name")
        Else 'User selected all other accounts
            _AccountName = "All Accounts"
        End If
        ' Lowered so that the LoadChecks call below skips rebuilding the view and only refreshes
        ' labels and ticks rows on the grid's current source.
        _InitComplete = False
        Vendors = Nothing
        GNewFile = False
        ' Both visibility toggles return to hidden. Their menu texts are reset too, so the
        ' Contains("Hide") test in their click handlers stays in step with the flags.
        tsmiShowExported.Text = "Show Exported Checks"
        _showExported = False
        ShowIgnoredToolStripMenuItem.Text = "Show Ignored Checks"
        _showIgnored = False

        Try
            LoadChecks()
            GVoidNumber = 0
            GIssuedNumber = 0

            If GStartDate > #1/1/2010# Then
                lblStartDate.Text = GStartDate.ToShortDateString
                lblEndDate.Text = GEndDate.ToShortDateString
            Else
                lblStartDate.Text = "N/A"
                lblEndDate.Text = "N/A"
            End If


            lblQBAcct.Text = "Checks Issued for " & _AccountName
            ' A fresh view over the shared table, sorted by TranDate, becomes the grid's data
            ' source.
            _dvAcctTrans = New DataView(AcctTransactions)
            _dvAcctTrans.Sort = "TranDate"


            ugCheckData.DataSource = _dvAcctTrans

            ' The grid's own sort is cleared and only an indicator is shown here. The TranDate
            ' sort column is added back after the rows are ticked.
            ugCheckData.DisplayLayout.Bands(0).SortedColumns.Clear()
            ugCheckData.DisplayLayout.Bands(0).Columns("TranDate").SortIndicator = SortIndicator.Ascending

            ' Rows are ticked before the status filter below is applied, so rows it will hide also
            ' get their Export value set.
            Call SelectTransactions()
            ' Temporary filter. SetRowFilter at the end of the Try block replaces it according to
            ' the two visibility flags.
            _dvAcctTrans.RowFilter = "Status <> 'Already Exported' and Status <> 'Already Ignored'"
            ' Adds TranDate as an ascending sort column without grouping by it.
            ugCheckData.DisplayLayout.Bands(0).SortedColumns.Add(ugCheckData.DisplayLayout.Bands(0).Columns("TranDate"), False, False)
            ' Hidden columns stay in each row, so the export mappings can still read their cells
            ' by key.
            ugCheckData.DisplayLayout.Bands(0).Columns("Country").Hidden = True
            ugCheckData.DisplayLayout.Bands(0).Columns("Postal").Hidden = True
            ugCheckData.DisplayLayout.Bands(0).Columns("State").Hidden = True
            ugCheckData.DisplayLayout.Bands(0).Columns("City").Hidden = True
            ugCheckData.DisplayLayout.Bands(0).Columns("Addr1").Hidden = True
            ugCheckData.DisplayLayout.Bands(0).Columns("Addr2").Hidden = True
            ugCheckData.DisplayLayout.Bands(0).Columns("EditSequence").Hidden = True
            ugCheckData.DisplayLayout.Bands(0).Columns("Currency").Hidden = True
            ugCheckData.DisplayLayout.Bands(0).Columns("ItemRef").Hidden = True
            ugCheckData.DisplayLayout.Bands(0).Columns("PayeeAcctNbr").Hidden = True
            ugCheckData.DisplayLayout.Bands(0).Columns("Quantity").Hidden = True
            ugCheckData.DisplayLayout.Bands(0).Columns("Location").Hidden = True
            ugCheckData.DisplayLayout.Bands(0).Columns("Memo").Hidden = True
            ugCheckData.DisplayLayout.Bands(0).Columns("AccountId").Hidden = True
            ugCheckData.DisplayLayout.Bands(0).Columns("BankAcctId").Hidden = True


            ' The starting total covers every row the grid lists under the filter above, ticked or
            ' not. Later Export changes adjust it one row at a time.
            _totalAmount = 0
            For Each gRow As UltraGridRow In ugCheckData.Rows
                _totalAmount += gRow.Cells("Amount").Value
            Next

            lblAmountTotal.Text = FormatCurrency(_totalAmount, 2, , , )
            ' LoadChecks can rebuild the view only from here on, after the grid and the totals are
            ' in place.
            _InitComplete = True
            'set row filter
            SetRowFilter()


        Catch ex As Exception
            MsgBox("File Import Error" & Chr(13) & "Reason: " & ex.Message, MsgBoxStyle.Exclamation, "Error Message")
            ' Rethrown so the caller learns that the load failed, after the user has already seen
            ' the message.
            Throw ex
        End Try
        Logger.log.Info("Exit fmPositivePayeReview InitializeData")
    End Sub


    ''' <summary>
    ''' Unless GNewFile is set, closing this form ends the application. Otherwise the flag is
    ''' cleared for the next close.
    ''' </summary>
    Private Sub BankAcctImportForm_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        If GNewFile = False Then
            Application.Exit()
        Else
            GNewFile = False
        End If
    End Sub


#Region "Transaction Processing"

    ''' <summary>
    ''' Deselects every grid row by index.
    ''' </summary>
    Private Sub ClearSelections()
        Dim ctr As Integer


        For ctr = 0 To ugCheckData.Rows.Count - 1
            ugCheckData.Rows(ctr).Selected = False
        Next
    End Sub
    ''' <summary>
    ''' Keeps the total and counters in step with the Export column. Ticking adds the row's amount
    ''' and raises the issued or voided counter by status, and unticking reverses both. For example,
    ''' ticking a Check Issued row of 125.00 raises the total by 125.00 and the issued count by 1.
    ''' The labels are rewritten after any cell change, even outside the Export column.
    ''' </summary>
    Private Sub ugCheckData_AfterCellUpdate(ByVal sender As Object, ByVal e As Infragistics.Win.UltraWinGrid.CellEventArgs) Handles ugCheckData.AfterCellUpdate
        If e.Cell.Column.Header.Caption = "Export?" Then
            If e.Cell.Value = "true" Then
                _totalAmount += e.Cell.Row.Cells("Amount").Value
                If e.Cell.Row.Cells("Status").Value.ToString = "Check Issued" Then
                    GIssuedNumber += 1
                ElseIf e.Cell.Row.Cells("Status").Value.ToString = "Check Voided" Then
                    GVoidNumber += 1
                End If
            Else
                _totalAmount -= e.Cell.Row.Cells("Amount").Value
                If e.Cell.Row.Cells("Status").Value.ToString = "Check Issued" Then
                    GIssuedNumber -= 1
                ElseIf e.Cell.Row.Cells("Status").Value.ToString = "Check Voided" Then
                    GVoidNumber -= 1
                End If
            End If
        End If

        lblVoidedCheckNumber.Text = GVoidNumber
        lblIssuedChecksNumber.Text = GIssuedNumber
        lblAmountTotal.Text = FormatCurrency(_totalAmount, 2, , , )

    End Sub

    ''' <summary>
    ''' Committing a row can change its TranDate, as CreateCSVRow does for voids, so the row is
    ''' moved to its sorted place.
    ''' </summary>
    Private Sub ugCheckData_AfterRowUpdate(ByVal sender As Object, ByVal e As Infragistics.Win.UltraWinGrid.RowEventArgs) Handles ugCheckData.AfterRowUpdate
        e.Row.RefreshSortPosition()
    End Sub
    ''' <summary>
    ''' Ticking Export also selects the row, and selected rows are what the ignore menu item acts
    ''' on.
    ''' </summary>
    Private Sub ugCheckData_CellChange(ByVal sender As Object, ByVal e As CellEventArgs) Handles ugCheckData.CellChange
        If e.Cell.Column.Key = "Export" Then
            e.Cell.Row.Selected = True
        End If
    End Sub
    ''' <summary>
    ''' Shows amounts as currency. The Message column holds the account name that btnExport_Click
    ''' groups by, and it is shown third with the caption Account.
    ''' </summary>
    Private Sub ugCheckData_InitializeLayout(ByVal sender As Object, ByVal e As InitializeLayoutEventArgs) Handles ugCheckData.InitializeLayout
        e.Layout.Bands(0).Columns("Amount").Format = "c"
        e.Layout.Bands(0).Columns("Message").Hidden = False
        e.Layout.Bands(0).Columns("Message").Header.Caption = "Account"
        e.Layout.Bands(0).Columns("Message").Header.VisiblePosition = 2


    End Sub

    ''' <summary>
    ''' Sets each row's Export value from its status and commits it with Update, so AfterCellUpdate
    ''' adjusts the total and counters for each change. GMatchNbr is reset to zero first.
    ''' </summary>
    Private Sub SelectTransactions()
        Dim ctr As Integer

        GMatchNbr = 0
        Dim amount As Decimal = 0

        For ctr = 0 To ugCheckData.Rows.Count - 1

            If ugCheckData.Rows(ctr).Cells("Status").Value IsNot "Check Issued" And ugCheckData.Rows(ctr).Cells("Status").Value IsNot "Check Voided" And ugCheckData.Rows(ctr).Cells("Status").Value IsNot "Ignore Check" Then
                ugCheckData.Rows(ctr).Cells("Export").Value = False
            Else
                ugCheckData.Rows(ctr).Cells("Export").Value = True
                amount += ugCheckData.Rows(ctr).Cells("Amount").Value
            End If
            ' Update commits the cell change to the bound row before the next row is touched.
            ugCheckData.Rows(ctr).Update()
        Next
        ugCheckData.Refresh()
    End Sub
    ''' <summary>
    ''' Unticks every row without committing, so the changes stay pending on each row.
    ''' </summary>
    Private Sub UnSelectTransactions()
        Dim ctr As Integer

        For ctr = 0 To ugCheckData.Rows.Count - 1

            ugCheckData.Rows(ctr).Cells("Export").Value = False
        Next
    End Sub

#End Region
    ''' <summary>
    ''' Saves the window size that fmAcctImport_Load restores on the next start.
    ''' </summary>
    Private Sub fmAcctImport_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        Logger.log.Debug("Enter:" & MethodInfo.GetCurrentMethod().Name)

        ' Only save the main window's position data if it is in the Normal state.
        ' Otherwise, the user's settings will be lost every time the window is
        ' shutdown while it is Minimized or Maximized.
        If Me.WindowState = FormWindowState.Normal Then
            My.Settings.fmPPExportSize = Me.Size
            My.Settings.Save()
        End If
        Logger.log.Debug("Exit:" & MethodInfo.GetCurrentMethod().Name)
    End Sub

    ''' <summary>
    ''' Restores the size that FormClosing saved.
    ''' </summary>
    Private Sub fmAcctImport_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Size = My.Settings.fmPPExportSize

    End Sub

    ''' <summary>
    ''' CloseApplication runs first, and then the message loop is ended.
    ''' </summary>
    Private Sub tsmiExit_Click(sender As Object, e As EventArgs) Handles tsmiExit.Click
        CloseApplication()
        Application.Exit()
    End Sub

    Private Sub tsmiHelpHome_Click(sender As Object, e As EventArgs) Handles tsmiHelpHome.Click
        Logger.log.Debug("Enter:" & MethodInfo.GetCurrentMethod().Name)
        ShowHelp("PositivePay", "Home")
        Logger.log.Debug("Exit:" & MethodInfo.GetCurrentMethod().Name)
    End Sub


    Private Sub tsmiRegInfo_Click(sender As Object, e As EventArgs)
        Logger.log.Debug("Enter:" & MethodInfo.GetCurrentMethod().Name)
        fmRegInfo.Show()
        Logger.log.Debug("Exit:" & MethodInfo.GetCurrentMethod().Name)
    End Sub
    Private Sub tsmiAbout_Click(sender As Object, e As EventArgs)

        Logger.log.Debug("Enter:" & MethodInfo.GetCurrentMethod().Name)
        ShowHome()
        Logger.log.Debug("Exit:" & MethodInfo.GetCurrentMethod().Name)
    End Sub
    Private Sub tsmiPurchase_Click(sender As Object, e As EventArgs) Handles tsmiPurchase.Click
        PurchaseNow()
    End Sub
    Private Sub calEndDate_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        LoadChecks()
    End Sub

    Private Sub calStartDate_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        LoadChecks()
    End Sub

    ''' <summary>
    ''' Refreshes the issued and voided counter labels and reticks the rows. Only after
    ''' initialisation does it rebuild the view: it counts rows by status through two temporary
    ''' filters, clears the filter and rebinds the grid.
    ''' </summary>
    Private Sub LoadChecks()
        Logger.log.Debug("Enter Load Checks")
        If _InitComplete Then
            _dvAcctTrans = New DataView(AcctTransactions)
            _dvAcctTrans.RowFilter = ""
            _dvAcctTrans.Sort = "TranDate"
            ' Each filter is applied just to read Count. It is cleared before binding, so the grid
            ' receives the unfiltered view.
            _dvAcctTrans.RowFilter = "Status like 'Void'"
            VoidedCheckNumber = _dvAcctTrans.Count
            lblVoidedCheckNumber.Text = VoidedCheckNumber.ToString
            _dvAcctTrans.RowFilter = "Status like 'Issued'"
            IssuedCheckNumber = _dvAcctTrans.Count
            lblIssuedChecksNumber.Text = IssuedCheckNumber.ToString

            _dvAcctTrans.RowFilter = ""
            lblQBAcct.Text = "Checks Issued for " & _AccountName

            Me.ugCheckData.DataSource = _dvAcctTrans

        End If
        ' On both paths the labels are set from GMatchNbr and GTransactionNbr before the rows are
        ' reticked.
        lblVoidedCheckNumber.Text = GMatchNbr.ToString
        lblIssuedChecksNumber.Text = GTransactionNbr.ToString
        Call SelectTransactions()

        Logger.log.Debug("Exit Load Checks")

    End Sub
#Region "Export"
    ''' <summary>
    ''' Builds and sends one export per account in three passes. The first pass sets up per-account
    ''' counters, lists, file names and mapping tables, keyed by preference Id. The second walks
    ''' every grid row, writes ticked rows to their account's buffer and marks them Exported or
    ''' Check Ignored without committing. The third adds the header and trailer and sends each
    ''' buffer. Grid rows are committed only at the end, so a failed account can still cancel its
    ''' pending row edits.
    ''' </summary>
    Friend Sub btnExport_Click(sender As Object, e As EventArgs) Handles btnExport.Click
        Logger.log.Debug("Enter:" & MethodInfo.GetCurrentMethod().Name)
        ' The distinct Message values of the table's default view give the set of accounts that
        ' appear in the loaded transactions.
        Dim acctTable As DataTable = DirectCast(AcctTransactions, DataTable).DefaultView.ToTable(True, "Message")
        Dim acctjtransCount As New Dictionary(Of String, Integer)
        Dim acctVoidCount As New Dictionary(Of String, Integer)
        Dim acctIgnoreCount As New Dictionary(Of String, Integer)
        Dim acctTotalAmount As New Dictionary(Of String, Decimal)
        ' Per-account state is keyed by the preference Id: the text buffer, the mapping table, the
        ' file name, and the checks and grid rows written. The last two let a failed send be
        ' undone.
        Dim acctExportFile As New Dictionary(Of Integer, StringBuilder)
        Dim acctExportError As New Dictionary(Of Int32, String)


        Dim acctExportRows As New Dictionary(Of Integer, List(Of IsssedChecksRow))
        Dim acctExportGridRow As New Dictionary(Of Integer, List(Of UltraGridRow))
        Dim acctFileName As New Dictionary(Of Integer, String)
        Dim acctExportFormat As New Dictionary(Of Integer, BankAccount.TranMappings.ExcelCSVMappingDataTable)

        Dim dvAppPref As New DataView(AccountPreferences)
        ' Maps an export format name to the first account Id that loaded it, so accounts sharing a
        ' format reuse that mapping table instead of reading it again.
        Dim _prevext As New Dictionary(Of String, Integer)

        For Each dr As DataRow In acctTable.Rows
            ' Apostrophes are doubled for the DataView filter literal. Each account name is
            ' expected to match a preference row, since row 0 is read unchecked.
            dvAppPref.RowFilter = String.Format("Name='{0}'", Replace(dr("Message").ToString, "'", "''"))

            Dim gLocalAppRow As CommonTables.PositivePayPreferencesRow = dvAppPref(0).Row
            acctjtransCount(gLocalAppRow.Id) = 0
            acctVoidCount(gLocalAppRow.Id) = 0
            acctIgnoreCount(gLocalAppRow.Id) = 0
            acctTotalAmount(gLocalAppRow.Id) = 0.0
            acctExportRows(gLocalAppRow.Id) = New List(Of IsssedChecksRow)
            acctExportGridRow(gLocalAppRow.Id) = New List(Of UltraGridRow)
            ' The extension defaults to csv when the account leaves it blank.
            Dim fileExtension As String = "csv"
            If Not String.IsNullOrWhiteSpace(gLocalAppRow.FileExtension) Then
                fileExtension = gLocalAppRow.FileExtension
            End If

            If Not acctExportFile.ContainsKey(gLocalAppRow.Id) Then

                If _prevext.ContainsKey(gLocalAppRow.ExportFormat) Then
                    acctExportFile.Add(gLocalAppRow.Id, New StringBuilder)
                    acctExportFormat.Add(gLocalAppRow.Id, acctExportFormat(_prevext(gLocalAppRow.ExportFormat)))
                    ' File names take the form prefix.timestamp.extension. The timestamp has 16
                    ' digits: year, month, day, hour, minute, second and hundredths. For example,
                    ' prefix PP with csv gives PP, a dot, the 16 digits, then .csv.
                    acctFileName.Add(gLocalAppRow.Id, String.Format("{0}.{1}.{2}", gLocalAppRow.FilePrefix, DateTime.Now.ToString("yyyyMMddhhmmssff"), fileExtension))

                Else
                    acctExportFile.Add(gLocalAppRow.Id, New StringBuilder)

                    ' The first account with this format reads its mapping table from disk and
                    ' records itself in _prevext for later accounts.
                    acctExportFormat.Add(gLocalAppRow.Id, BankAccount.CSVFile.ReadFileFormat(gLocalAppRow.ExportFormat))
                    _prevext.Add(gLocalAppRow.ExportFormat, gLocalAppRow.Id)


                    acctFileName.Add(gLocalAppRow.Id, String.Format("{0}.{1}.{2}", gLocalAppRow.FilePrefix, DateTime.Now.ToString("yyyyMMddhhmmssff"), fileExtension))
                End If
            End If
        Next

        Try
            ' Local total and count of written rows. This local shadows the field of the same name
            ' that backs the on-screen total.
            Dim _totalAmount As Decimal = 0.0
            Dim _transCount As Integer = 0
            Dim _acctId As Integer = 1

            Dim _line As String = ""

            Try
                _isExportInProgress = True
                ' The view filter is cleared so that rows hidden by SetRowFilter are walked too.
                ' SetRowFilter restores it after the loop.
                _dvAcctTrans.RowFilter = ""

                For Each gRow As UltraGridRow In ugCheckData.Rows


                    ' The row's AccountId selects the preference row, mapping table and buffer set
                    ' up in the first pass. It must be one of the Ids found there through the
                    ' account names.
                    _acctId = gRow.Cells("AccountId").Value
                    dvAppPref.RowFilter = String.Format("ID='{0}'", _acctId)
                    Dim gLocalAppRow As CommonTables.PositivePayPreferencesRow = dvAppPref(0).Row
                    Logger.log.Info(String.Format("export:{0}|, status:{1}|, filter:{2}|, name:{3}|, amount:{4}| accountId:{5}", gRow.Cells("Export").Value, gRow.Cells("Status").Value.ToString, gRow.IsFilteredOut, gRow.Cells("Payee").Value.ToString, gRow.Cells("Amount").Value.ToString, _acctId))

                    ' A row goes to the file only when Export is checked, its status is not
                    ' "Ignore Check" or "Already Ignored", and the grid's column filter shows it.
                    ' Rows marked "Already Exported" and checked through Check All are written
                    ' again.
                    If gRow.Cells("Export").Value And Not gRow.Cells("Status").Value.ToString.Equals("Ignore Check") And Not gRow.Cells("Status").Value.ToString.Equals("Already Ignored") And Not gRow.IsFilteredOut Then
                        ' A mapping row named 'fixed' selects the fixed-width builder. Otherwise
                        ' the row is built as delimited text.
                        If acctExportFormat(_acctId).Select("mappingname='fixed'").Length > 0 Then
                            _line = CreateFixedRow(gRow, acctExportFormat(_acctId), gLocalAppRow)
                        Else
                            _line = CreateCSVRow(gRow, acctExportFormat(_acctId), gLocalAppRow)

                        End If
                        ' The check is recorded in ExportedChecks under the file name without its
                        ' extension. This happens after the line is built, so a TranDate replaced
                        ' for a void is what gets stored.
                        Dim issue = AddToExports(gRow, IO.Path.GetFileNameWithoutExtension(acctFileName(_acctId)))
                        acctExportRows(_acctId).Add(issue)
                        acctExportGridRow(_acctId).Add(gRow)

                        acctjtransCount(_acctId) += 1
                        ' Amounts of zero or less count as voids. AddHeaderAndTrailer receives the
                        ' written count minus the voids as its issue count, so 5 written with 2
                        ' voids gives 3.
                        If gRow.Cells("Amount").Value <= 0 Then
                            acctVoidCount(_acctId) += 1
                        End If
                        acctTotalAmount(_acctId) += gRow.Cells("Amount").Value
                        acctExportFile(_acctId).AppendLine(_line)
                        ' Unchecking Export raises AfterCellUpdate, which subtracts the amount
                        ' from the on-screen total, and the check from its counter while the
                        ' status is still issued or voided. NoEdit stops the row from being
                        ' selected again in this session.
                        gRow.Cells("Export").Value = False
                        gRow.Cells("Status").Value = "Exported"
                        gRow.Activation = Activation.NoEdit
                        _transCount += 1
                        _totalAmount += gRow.Cells("Amount").Value
                    ElseIf gRow.Cells("Export").Value And (gRow.Cells("Status").Value.ToString.Equals("Ignore Check") Or gRow.Cells("Status").Value.ToString.Equals("Already Ignored")) And Not gRow.IsFilteredOut Then
                        acctIgnoreCount(gLocalAppRow.Id) += 1
                        AddToExports(gRow, $"Ignored on {DateTime.Now.ToShortDateString}")
                        gRow.Cells("Status").Value = "Check Ignored"
                        gRow.Cells("Export").Value = False
                        gRow.Activation = Activation.NoEdit

                    End If
                Next

                ' Restores the view filter cleared before the loop, according to the two
                ' visibility flags.
                SetRowFilter()
                ' The audit row is filled in now, but it is added only after the per-account
                ' results are known.
                Dim auditRow = AuditLog.NewAuditLogRow
                auditRow.Action = "Export Files Saved"
                auditRow.User = Security.Principal.WindowsIdentity.GetCurrent().Name
                auditRow._Date = DateTime.Now
                auditRow.Summary = "Exported File to Summary"
                auditRow.Details = ""

                Dim sbf As New StringBuilder

                sbf.AppendLine("Export Results: ")
                sbf.AppendLine(String.Empty)

                Dim exportLocation As String = String.Empty
                Dim exportList As New List(Of String)
                ' Third pass, once per account: the buffer gets its header and trailer and is then
                ' sent to the configured endpoint. Errors are caught per account, so one failure
                ' does not stop the others.
                For Each dr As DataRow In acctTable.Rows
                    dvAppPref.RowFilter = String.Format("Name='{0}'", Replace(dr("Message").ToString, "'", "''"))

                    Dim gLocalAppRow As CommonTables.PositivePayPreferencesRow = dvAppPref(0).Row
                    Dim theEndpointSetting As EndPointSetting = StartUp.GApplicationSettings.EndPoints.Find(Function(p) p.EndPointName = gLocalAppRow.EndPoint)
                    Try
                        ' The count and amount passed here are totals of written rows only.
                        ' Ignored rows are not included.
                        AddHeaderAndTrailer(acctExportFile(gLocalAppRow.Id), acctExportFormat(gLocalAppRow.Id), gLocalAppRow, acctjtransCount(gLocalAppRow.Id), acctTotalAmount(gLocalAppRow.Id), acctjtransCount(gLocalAppRow.Id) - acctVoidCount(gLocalAppRow.Id))

                        ' When no endpoint name matches the account's EndPoint and there is content,
                        ' nothing is written and an error is recorded for the account.
                        If theEndpointSetting Is Nothing And acctExportFile(gLocalAppRow.Id).ToString.Length > 0 Then
                            Throw New Exception($"No endpoint named {gLocalAppRow.EndPoint} is configured.")
                        End If
                        ' File endpoints write into the default file location. Any other export
                        ' type is sent through ExportToFTPs.
                        If theEndpointSetting IsNot Nothing And acctExportFile(gLocalAppRow.Id).ToString.Length > 0 Then
                            If theEndpointSetting.ExportType = "File" Then
                                ExportToFile(acctExportFile(gLocalAppRow.Id).ToString, acctFileName(gLocalAppRow.Id), StartUp.GApplicationSettings.DefaultFileLocation, theEndpointSetting)
                                exportLocation = $" to {StartUp.GApplicationSettings.DefaultFileLocation} "
                            Else
                                ExportToFTPs(acctExportFile(gLocalAppRow.Id).ToString, acctFileName(gLocalAppRow.Id), theEndpointSetting)
                            End If
                            exportList.Add(theEndpointSetting.EndPointName)
                        End If
                    Catch ex As Exception

                        ' Undo for this account only. Its ExportedChecks rows are deleted and the
                        ' pending edits on its grid rows are cancelled, so those checks go back to
                        ' their earlier status and tick.
                        For Each exportedCheck As IsssedChecksRow In acctExportRows(gLocalAppRow.Id)
                            exportedCheck.Delete()
                        Next

                        For Each gRow As UltraGridRow In acctExportGridRow(gLocalAppRow.Id)
                            gRow.CancelUpdate()
                        Next

                        ' This message replaces the account's success line in the summary.
                        acctExportError(gLocalAppRow.Id) = $"Error exporting transactions for account:{gLocalAppRow.Name}. Error:{ex.Message}"


                    End Try
                Next
                ' Accepting here makes the deletions above final, so the saved table holds only
                ' checks from accounts that were sent.
                ExportedChecks.AcceptChanges()

                ' Demo mode saves ExportedChecks as plain XML. Otherwise the table is written
                ' through the AES helper with the upper-cased software key.
                If ShowDemo Then
                    Call ExportedChecks.WriteXml(ExportedChecksLocation)
                Else
                    CommonFucntions.CommonFunctions.WriteDataTableToFileAES(ExportedChecks, eExportedChecksLocation, _SoftwareKey.SoftwareKey.ToUpper)
                End If

                ' The keys were built from Integer Ids, and the filter compares the Id column with
                ' each key's text.
                For Each LocalId As String In acctjtransCount.Keys
                    dvAppPref.RowFilter = String.Format("Id='{0}'", LocalId)
                    Dim gLocalAppRow As CommonTables.PositivePayPreferencesRow = dvAppPref(0).Row
                    If Not acctExportError.ContainsKey(gLocalAppRow.Id) Then
                        sbf.AppendLine($"{gLocalAppRow.Name} account exported {acctjtransCount(gLocalAppRow.Id)} and ignored {acctIgnoreCount(gLocalAppRow.Id)} checks. Save to file {acctFileName(gLocalAppRow.Id)}")

                    Else
                        sbf.AppendLine(acctExportError(gLocalAppRow.Id))
                    End If
                    sbf.AppendLine("")

                Next
                ' The audit details hold the same summary that the user is shown.
                auditRow.Details = sbf.ToString
                AuditLog.AddAuditLogRow(auditRow)
                SaveAuditLog()

                ' Committing every row now makes the Exported and Check Ignored statuses final,
                ' and lets AfterRowUpdate move rows to their sorted place.
                For Each gRow As UltraGridRow In ugCheckData.Rows

                    gRow.Update()
                Next

                ShowMessage(sbf.ToString)
            Catch ex As Exception
                ' Any error outside the per-account handler rolls everything back. Pending
                ' ExportedChecks changes are rejected, grid edits are cancelled, and every row
                ' becomes editable again, which undoes the NoEdit set during the walk.
                ShowMessage("Failed to send files.  Error: " & ex.Message)
                ExportedChecks.RejectChanges()
                For Each gRow As UltraGridRow In ugCheckData.Rows
                    gRow.CancelUpdate()
                    gRow.Activation = Activation.AllowEdit
                Next


            End Try
        Catch ex As Exception
            ' Reached when the inner rollback itself throws. The error is shown, pending
            ' ExportedChecks changes are rejected and the exception is logged.
            ShowMessage("Error saving file.  Error Message: " & ex.Message)
            ExportedChecks.RejectChanges()
            Logger.log.Error("Error Exporting Payment File.", ex)
        End Try
        _isExportInProgress = False
        Logger.log.Debug("Exit:" & MethodInfo.GetCurrentMethod().Name)
    End Sub

    ''' <summary>
    ''' Sends one file's text to an FTP-style endpoint. When the endpoint names a PGP type other
    ''' than None, encryption is attempted first, and a False result stops the send. Saved
    ''' credentials are used directly; otherwise the login dialog decides, and only OK counts as
    ''' connected. Every failure is logged and rethrown with the file name and server, and
    ''' btnExport_Click records it as that account's error.
    ''' </summary>
    Private Sub ExportToFTPs(ByVal fileContents As String, ByVal filename As String, ByVal endpoint As EndPointSetting)

        Logger.log.Debug("Enter Export to FTPS")
        Try
            _isExportInProgress = True
            If Not String.IsNullOrEmpty(endpoint.PgpEncryptionType) Then
                If Not endpoint.PgpEncryptionType.Equals("None") And Not String.IsNullOrWhiteSpace(endpoint.PgpEncryptionType) Then
                    If PgpEncryptString(endpoint, fileContents) = False Then
                        Throw New Exception("Encryption of Export Failed.  Please check user settings and keys.")
                    End If
                End If
            End If
            Dim ftpTransfer As New dlgFtpLogin(endpoint.ExportType, endpoint)
            Dim connected = False
            If Not String.IsNullOrWhiteSpace(endpoint.FtpPwd) And Not String.IsNullOrWhiteSpace(endpoint.FtpId) Then
                ftpTransfer.ConnectToFTP(endpoint.FtpId, endpoint.FtpPwd, endpoint)
                connected = True
            Else
                connected = (ftpTransfer.ShowDialog() = DialogResult.OK)
            End If
            If connected Then
                ' The text is turned into bytes with the system default encoding and uploaded from
                ' memory, so no local file is written.
                Dim filestream As New System.IO.MemoryStream(System.Text.Encoding.Default.GetBytes(fileContents))
                Try
                    ' The folder is changed only when an upload folder is configured. Otherwise
                    ' the file lands in the server's starting folder.
                    If Not String.IsNullOrEmpty(endpoint.FtpUploadFolder) Then
                        CType(ftpTransfer.FTPSession, ComponentPro.IO.IFileSystem).SetCurrentDirectory(endpoint.FtpUploadFolder)
                    End If
                    ftpTransfer.FTPSession.UploadFile(filestream, filename)
                Finally
                    ' The session is disconnected and the dialog disposed whether or not the
                    ' upload succeeded.
                    ftpTransfer.FTPSession.Disconnect()
                    ftpTransfer.Dispose()
                End Try
                Logger.log.Info("File (" & filename & ") uploaded to " & endpoint.FtpUploadServer)
            Else
                Throw New Exception($"Login Failed to {endpoint.FtpUploadServer}")
            End If
        Catch ex As Exception
            Logger.log.Error("Failed to upload file " & filename & " to " & endpoint.FtpUploadServer, ex)
            Throw New Exception("Failed to upload file " & filename & " to " & endpoint.FtpUploadServer + " Message:" + ex.Message)
        End Try

        Logger.log.Debug("Exit Export to FTPS")

    End Sub

    ''' <summary>
    ''' Writes one file's text to disk, after the same optional PGP step as ExportToFTPs. The
    ''' StreamWriter replaces any file already at the path. Failures propagate to the per-account
    ''' handler in btnExport_Click.
    ''' </summary>
    Private Sub ExportToFile(ByVal fileContents As String, ByVal filename As String, ByVal exportlocation As String, ByVal endpoint As EndPointSetting)
        Logger.log.Debug("Enter Export to File")
        If Not String.IsNullOrEmpty(endpoint.PgpEncryptionType) Then
            If Not endpoint.PgpEncryptionType.Equals("None") And Not String.IsNullOrWhiteSpace(endpoint.PgpEncryptionType) Then
                If PgpEncryptString(endpoint, fileContents) = False Then
                    Throw New Exception("Encryption of Export Failed.  Please check user settings and keys.")
                End If
            End If
        End If
        Dim fullPath As String = $"{exportlocation}//{filename}"
        Using excelExport As New System.IO.StreamWriter(fullPath)
            excelExport.Write(fileContents)
        End Using
        Logger.log.Info("File " & fullPath & " saved. ")
        Logger.log.Debug("Exit Export to File")
    End Sub

    ''' <summary>
    ''' Builds one delimited line from a grid row. The mapping table mixes named settings, which
    ''' have a MappingName, with column rows, which leave it empty. Column rows are read in table
    ''' order, and each adds one field and a separator, so an empty cell still keeps later fields in
    ''' place.
    ''' </summary>
    Public Function CreateCSVRow(ByVal exportrow As UltraGridRow, ByVal excelformat As BankAccount.TranMappings.ExcelCSVMappingDataTable, ByVal preferenceRow As CommonTables.PositivePayPreferencesRow) As String
        Logger.log.Debug("Enter Create CSVRow ")
        Dim _line As String = ""
        Dim quote As Boolean = False
        Dim Col As String = ""
        Dim checkIssueDT As DataView = New DataView(ExportedChecks)
        Dim separator As String = ","
        Dim exportMappingFiles As New Dictionary(Of String, String)
        Try
            ' The first pass reads named settings (rows with a MappingName). A duplicate name
            ' makes Add throw, and the error is logged and passed to the caller.
            For Each row As BankAccount.TranMappings.ExcelCSVMappingRow In excelformat.Rows
                If Not String.IsNullOrEmpty(row("MappingName").ToString) Then
                    exportMappingFiles.Add(row("MappingName").ToString, row("Value").ToString)
                    If row("MappingName").ToString.ToLower.Equals("separator") And Not String.IsNullOrEmpty(row("Value").ToString) Then
                        separator = row("Value").ToString
                    End If
                End If
            Next
        Catch ex As Exception
            Logger.log.Error("Error reading the named mapping settings. Exception: " & ex.Message)
            Throw
        End Try

        Try


            Dim columns As String()
            Dim ExportCol As String
            ' For voids, when the preference is Yes, a previously exported check with the same
            ' date, number, account and routing number supplies its CheckDate. That date is
            ' written into the row's TranDate cell, so the Date columns below use it.
            If preferenceRow.UseExportDateForVoid = "Yes" And Not exportrow.Cells("Amount").Value > 0 Then
                Dim filterdate As String = "CheckDate='" & DateTime.Parse(CStr(exportrow.Cells("TranDate").Value)).ToShortDateString & "' and CheckNumber like '" & Replace(exportrow.Cells("RefNo").Value.ToString, "'", "''") & "' and BankAccount like '" & Replace(preferenceRow.AccountNumber, "'", "''") & "' and RoutingNumber like '" & Replace(preferenceRow.RoutingNumber, "'", "''") & "'"

                checkIssueDT.RowFilter = filterdate
                If checkIssueDT.Count > 0 Then
                    exportrow.Cells("TranDate").Value = checkIssueDT.Item(0)("CheckDate")
                End If
            End If

            For Each row As BankAccount.TranMappings.ExcelCSVMappingRow In excelformat.Rows
                Col = ""
                If String.IsNullOrEmpty(row("MappingName").ToString) Then
                    ExportCol = ""

                    ' ColumnName may list several columns separated by commas. Their values are
                    ' joined with colons, so RefNo,Payee gives '1001:Smith', and apostrophes are
                    ' removed.
                    columns = row("ColumnName").ToString.Split(","c)

                    If columns.Length > 1 Then
                        ExportCol = ""
                        For Each ColL In columns
                            ExportCol = ExportCol & exportrow.Cells(ColL).Value.ToString & ":"
                        Next
                        ExportCol = ExportCol.Remove(ExportCol.Length - 1)
                        Col = ExportCol.Replace("'", "")
                        Dim datatype As String
                        If String.IsNullOrEmpty(row("DataType").ToString) Then
                            datatype = "String"
                        Else
                            datatype = row("DataType").ToString
                        End If
                        ' Only the String and Regex types apply to joined columns. Any other type
                        ' keeps the joined text unchanged.
                        Select Case datatype
                            Case "String", "StringQuote"
                                If String.IsNullOrEmpty(row("Value").ToString) Then
                                    Col = Col.ToString.Replace("'", "")
                                Else
                                    Col = Col.ToString.Replace("'", "")
                                    ' Value acts as a composite format with the text as argument
                                    ' 0, so Value 'PAY-{0}' turns 'Smith' into 'PAY-Smith'.
                                    Col = String.Format(row("Value"), Col)
                                End If

                                ' Truncation comes before quoting. With MaxLength 5 and
                                ' StringQuote, 'Jonathan' becomes "Jonat" in quotes, seven
                                ' characters in all.
                                If Not String.IsNullOrEmpty(row("MaxLength").ToString) Then
                                    If Col.Length > row("MaxLength") Then
                                        Col = Col.Substring(0, CInt(row("MaxLength")))
                                    End If
                                End If
                                If datatype.Equals("StringQuote") Then
                                    Col = """" & Col & """"
                                End If


                            Case "Regex", "RegexQuote"
                                ' Value is a pattern whose matches are deleted, so '[^0-9]' turns
                                ' '12-34' into '1234'.
                                Col = Regex.Replace(Col.ToString, CStr(row("Value")), "")
                                If Not String.IsNullOrEmpty(row("MaxLength").ToString) Then
                                    If Col.Length > row("MaxLength") Then
                                        Col = Col.Substring(0, CInt(row("MaxLength")))
                                    End If
                                End If
                                If datatype.Equals("RegexQuote") Then
                                    Col = """" & Col & """"
                                End If

                            Case Else
                        End Select

                        _line = _line & Col & separator
                    Else
                        'one column mapping
                        ExportCol = columns(0)
                        ' A Nothing or empty cell leaves Col empty, so the field is written blank.
                        If exportrow.Cells(ExportCol).Value IsNot Nothing Then
                            If Not String.IsNullOrEmpty(exportrow.Cells(ExportCol).Value.ToString) Then
                                Dim datatype As String
                                If String.IsNullOrEmpty(row("DataType").ToString) Then
                                    datatype = "String"
                                Else
                                    datatype = row("DataType").ToString
                                End If
                                Select Case datatype
                                    Case "Boolean"
                                        ' Boolean values are parsed and then turned back into text
                                        ' such as True.
                                        Col = Boolean.Parse(exportrow.Cells(ExportCol).Value.ToString.Replace("'", ""))
                                    Case "String", "StringQuote"
                                        If String.IsNullOrEmpty(row("Value").ToString) Then
                                            Col = exportrow.Cells(ExportCol).Value.ToString.Replace("'", "")
                                        Else
                                            Col = exportrow.Cells(ExportCol).Value.ToString.Replace("'", "")
                                            Col = String.Format(row("Value"), Col)
                                        End If

                                        If Not String.IsNullOrEmpty(row("MaxLength").ToString) Then
                                            If Col.Length > row("MaxLength") Then
                                                Col = Col.Substring(0, CInt(row("MaxLength")))
                                            End If
                                        End If
                                        If datatype.Equals("StringQuote") Then
                                            Col = """" & Col & """"
                                        End If


                                    Case "Regex", "RegexQuote"
                                        Col = Regex.Replace(exportrow.Cells(ExportCol).Value.ToString, CStr(row("Value")), "")
                                        If Not String.IsNullOrEmpty(row("MaxLength").ToString) Then
                                            If Col.Length > row("MaxLength") Then
                                                Col = Col.Substring(0, CInt(row("MaxLength")))
                                            End If
                                        End If
                                        If datatype.Equals("RegexQuote") Then
                                            Col = """" & Col & """"
                                        End If
                                    Case "Decimal"
                                        If String.IsNullOrEmpty(row("Value").ToString) Then
                                            Col = exportrow.Cells(ExportCol).Value.ToString.Replace("'", "")
                                        Else
                                            ' RemoveDecimal writes the amount as cents: 12.5
                                            ' formats as '12.50' and becomes '1250'. Any other
                                            ' Value is used as a numeric format string.
                                            If row("Value").ToString.Equals("RemoveDecimal") Then
                                                Col = CDec(exportrow.Cells(ExportCol).Value).ToString("0.00").Replace(".", "")
                                            Else
                                                Col = CDec(exportrow.Cells(ExportCol).Value).ToString(row("Value").ToString)
                                            End If
                                        End If

                                    Case "Date"
                                        If String.IsNullOrEmpty(row("Value").ToString) Then
                                            Col = exportrow.Cells(ExportCol).Value.ToString.Replace("'", "")
                                        Else
                                            ' A non-empty Value is a date format string applied to
                                            ' the cell.
                                            Col = CDate(exportrow.Cells(ExportCol).Value).ToString(row("Value").ToString)
                                        End If
                                    Case "Constant"
                                        Col = row("Value")
                                    ' TranType writes the IssuedCheck setting for positive amounts
                                    ' and VoidedCheck otherwise. Both must be named in the
                                    ' mapping, or the dictionary lookup throws.
                                    Case "TranType"
                                        If exportrow.Cells("Amount").Value > 0 Then
                                            Col = exportMappingFiles("IssuedCheck")
                                        Else
                                            Col = exportMappingFiles("VoidedCheck")
                                        End If
                                    Case Else
                                        Col = exportrow.Cells(ExportCol).Value.ToString.Replace("'", "")
                                End Select

                            End If
                        End If
                        _line = _line & Col & separator
                    End If
                End If
            Next

            ' Drops the last character, which with the default comma is the separator after the
            ' last field.
            _line = _line.Substring(0, _line.Length - 1)

        Catch ex As Exception
            Logger.log.Error("Error creating a row from the mapping files. Exception: " & ex.Message)
            Throw
        End Try
        Return _line
    End Function
    ''' <summary>
    ''' Puts an optional header line before a buffer of transaction lines and an optional trailer
    ''' line after it. Each is a composite format whose arguments come from a semicolon-separated
    ''' list of token names, so token order decides {0}, {1} and so on. A rowlength setting pads
    ''' both lines to that width. For example, headercolumns 'transactioncount;totalamount' with 3
    ''' checks totalling 150.25 supplies 3 and 15025.
    ''' </summary>
    Public Sub AddHeaderAndTrailer(ByVal transactionsString As StringBuilder, ByVal excelformat As BankAccount.TranMappings.ExcelCSVMappingDataTable,
                                   ByVal preferenceRow As CommonTables.PositivePayPreferencesRow, ByVal count As Integer, ByVal amount As Decimal, ByVal issuecount As Integer)
        Dim headerFormat As String = String.Empty
        Dim headerColumns As String()
        Dim trailerFormat As String = String.Empty
        Dim trailerColumns As String()
        Dim rowLength As Integer

        Try
            For Each row As BankAccount.TranMappings.ExcelCSVMappingRow In excelformat.Rows
                If Not String.IsNullOrEmpty(row("MappingName").ToString) Then
                    If row("MappingName").ToString.ToLower.Equals("headerformat") Then
                        headerFormat = row("Value").ToString
                    ElseIf row("MappingName").ToString.ToLower.Equals("headercolumns") Then
                        headerColumns = row("Value").ToString.Split(";")
                    ElseIf row("MappingName").ToString.ToLower.Equals("trailerformat") Then
                        trailerFormat = row("Value").ToString
                    ElseIf row("MappingName").ToString.ToLower.Equals("trailercolumns") Then
                        trailerColumns = row("Value").ToString.Split(";")
                    ElseIf row("MappingName").ToString.ToLower.Equals("rowlength") Then
                        rowLength = Integer.Parse(row("Value").ToString)
                    End If
                End If
            Next
        Catch ex As Exception
            Logger.log.Error("Error reading the named mapping settings. Exception: " & ex.Message)
            Throw
        End Try
        ' Total in cents for the totalamount token. The totalamountwithdecimal token passes the
        ' decimal amount itself.
        Dim totalamount As Integer = Convert.ToInt32(amount * 100)
        Dim exportdate As String = DateTime.Now.ToString("MMddyyyy")
        ' The account number is parsed as a 64-bit integer on every call, whether or not a header
        ' or trailer uses it, so it must consist of digits.
        Dim accountNumber As Int64 = Int64.Parse(preferenceRow.AccountNumber)
        If Not String.IsNullOrWhiteSpace(headerFormat) Then

            Dim obj As New List(Of Object)
            ' Unknown token names add no argument, so later tokens move up one position.
            For Each hcol As String In headerColumns
                Select Case hcol.ToLower
                    Case "totalamountwithdecimal"
                        obj.Add(amount)
                    Case "totalamount"
                        obj.Add(totalamount)
                    Case "transactioncount"
                        obj.Add(count)
                    Case "date"
                        obj.Add(exportdate)
                    Case "datetoformat"
                        obj.Add(DateTime.Now)
                    Case "accountname"
                        obj.Add(preferenceRow.CompanyName)
                    Case "issuecount"
                        obj.Add(issuecount)
                    Case "bankmarket"
                        obj.Add(preferenceRow.RoutingNumber)
                    Case "bankaccountnumber"
                        obj.Add(accountNumber)
                    Case "clientname"
                        obj.Add(preferenceRow.CompanyName)

                End Select
            Next

            If rowLength > 0 Then
                ' Inserting at index 0 puts the header ahead of the transaction lines already in
                ' the buffer.
                transactionsString.Insert(0, String.Format(headerFormat, obj.ToArray()).PadRight(rowLength) & Environment.NewLine)
            Else
                transactionsString.Insert(0, String.Format(headerFormat, obj.ToArray()) & Environment.NewLine)
            End If

        End If

        If Not String.IsNullOrWhiteSpace(trailerFormat) Then

            Dim obj As New List(Of Object)
            For Each hcol As String In trailerColumns
                Select Case hcol.ToLower
                    Case "totalamountwithdecimal"
                        obj.Add(amount)
                    Case "totalamount"
                        obj.Add(totalamount)
                    Case "transactioncount"
                        obj.Add(count)
                    Case "issuecount"
                        obj.Add(issuecount)
                    Case "date"
                        obj.Add(exportdate)
                    Case "bankmarket"
                        obj.Add(preferenceRow.RoutingNumber)
                    Case "bankaccountnumber"
                        obj.Add(accountNumber)
                    Case "clientname"
                        obj.Add(preferenceRow.CompanyName)
                    Case "accountname"
                        obj.Add(preferenceRow.CompanyName)

                End Select
            Next

            If rowLength > 0 Then
                ' PadRight only widens a line; a longer line is left as it is.
                transactionsString.AppendLine(String.Format(trailerFormat, obj.ToArray()).PadRight(rowLength))
            Else
                transactionsString.AppendLine(String.Format(trailerFormat, obj.ToArray()))
            End If
        End If

    End Sub

    ''' <summary>
    ''' Builds one fixed-width line. The fixedrowcolumns setting lists tokens separated by
    ''' semicolons, which become the arguments of fixedrowformat in order, and the result is padded
    ''' to rowlength. For example, tokens 'refno;amount' with format '{0:D10}{1:D12}', check 1001
    ''' and amount 25.00 give '0000001001000000002500'.
    ''' </summary>
    Public Function CreateFixedRow(ByVal exportrow As UltraGridRow, ByVal excelformat As BankAccount.TranMappings.ExcelCSVMappingDataTable, ByVal preferenceRow As CommonTables.PositivePayPreferencesRow) As String
        Logger.log.Debug("Enter Create CreateFixedRow")
        Dim _line As String = ""
        Dim fixedRowFormat As String = String.Empty
        Dim quote As Boolean = False
        Dim dataObj As New List(Of Object)
        Dim transDate As String
        Dim amount As Integer
        Dim status As String
        Dim refNo As Integer
        Dim rowLength As Integer
        Dim fixedRow As String()
        Dim accountNumber As Int64
        Dim dateFormat As String = "MMddyyyy"
        ' The default payee pattern keeps letters, digits and spaces. The payeeregexexpression
        ' setting replaces it.
        Dim payeeRegEx As String = "[^A-Za-z0-9 ]"
        Dim issueValue As String = ""
        Dim voidValue As String = ""
        Dim removeFromRefNo As String = ""
        Dim refValue As String = String.Empty

        Dim checkIssueDT As DataView = New DataView(ExportedChecks)
        Dim exportMappingFiles As New Dictionary(Of String, String)
        Try
            For Each row As BankAccount.TranMappings.ExcelCSVMappingRow In excelformat.Rows
                If Not String.IsNullOrEmpty(row("MappingName").ToString) Then
                    If row("MappingName").ToString.ToLower.Equals("fixedrowformat") Then
                        fixedRowFormat = row("Value").ToString
                    ElseIf row("MappingName").ToString.ToLower.Equals("fixedrowcolumns") Then
                        fixedRow = row("Value").ToString.Split(";")
                    ElseIf row("MappingName").ToString.ToLower.Equals("rowlength") Then
                        rowLength = Integer.Parse(row("Value").ToString)
                    ElseIf row("MappingName").ToString.ToLower.Equals("payeeregexexpression") Then
                        payeeRegEx = row("Value").ToString
                    ElseIf row("MappingName").ToString.ToLower.Equals("dateformat") Then
                        dateFormat = row("Value").ToString
                    ElseIf row("MappingName").ToString.ToLower.Equals("voidedcheck") Then
                        voidValue = row("Value").ToString
                    ElseIf row("MappingName").ToString.ToLower.Equals("issuedcheck") Then
                        issueValue = row("Value").ToString
                    ElseIf row("MappingName").ToString.ToLower.Equals("removefromrefno") Then
                        removeFromRefNo = row("Value").ToString
                    End If

                End If
            Next
        Catch ex As Exception
            Logger.log.Error("Error reading the named mapping settings. Exception: " & ex.Message)
            Throw
        End Try
        Try

            transDate = DateTime.Parse(CStr(exportrow.Cells("TranDate").Value)).ToString(dateFormat)
            ' Unlike CreateCSVRow, this replaces only the local transDate with the earlier check's
            ' date. The grid cell is left unchanged.
            If preferenceRow.UseExportDateForVoid = "Yes" And Not exportrow.Cells("Amount").Value > 0 Then
                Dim filterdate As String = "CheckDate='" & DateTime.Parse(CStr(exportrow.Cells("TranDate").Value)).ToShortDateString & "' and CheckNumber like '" & Replace(exportrow.Cells("RefNo").Value.ToString, "'", "''") & "' and BankAccount like '" & Replace(preferenceRow.AccountNumber, "'", "''") & "' and RoutingNumber like '" & Replace(preferenceRow.RoutingNumber, "'", "''") & "'"

                checkIssueDT.RowFilter = filterdate
                If checkIssueDT.Count > 0 Then
                    ' The replacement date uses the dateformat setting.
                    transDate = DateTime.Parse(CStr(checkIssueDT.Item(0)("CheckDate").ToString)).ToString(dateFormat)
                End If
            End If
            ' Positive amounts take the issuedcheck setting as their record type, and all others
            ' take voidedcheck. Either value is empty when not configured.
            If exportrow.Cells("Amount").Value > 0 Then
                status = issueValue
            Else
                status = voidValue
            End If
            ' Amount in cents, so 25.00 becomes 2500.
            amount = Decimal.ToInt32(Decimal.Parse(exportrow.Cells("amount").Value.ToString) * 100)

            ' The removefromrefno text is stripped from the check number, which is then parsed as
            ' a decimal and truncated to an integer, so 'CHK1001' with 'CHK' gives 1001. If
            ' parsing fails, the raw text is used, and Decimal.Parse below must then succeed on it
            ' or the whole row fails.
            If removeFromRefNo.Length > 0 Then
                Dim newRef As Decimal
                If Decimal.TryParse(exportrow.Cells("RefNo").Value.ToString.Replace(removeFromRefNo, ""), newRef) Then
                    refValue = Decimal.ToInt32(Decimal.Parse(newRef)).ToString
                End If
            Else
                Dim newRef As Decimal
                If Decimal.TryParse(exportrow.Cells("RefNo").Value.ToString, newRef) Then
                    refValue = Decimal.ToInt32(Decimal.Parse(newRef)).ToString
                End If
            End If
            If String.IsNullOrWhiteSpace(refValue) Then
                refValue = exportrow.Cells("RefNo").Value.ToString
            End If
            refNo = Decimal.ToInt32(Decimal.Parse(refValue))

            ' Tokens are compared in lower case. The voidedcheck and issuedcheck tokens add
            ' nothing, and any other unmatched token reads the grid cell of that name as text.
            For Each col As String In fixedRow
                Select Case col.ToLower
                    Case "amountwithdecimal"
                        dataObj.Add(Decimal.Parse(exportrow.Cells("amount").Value.ToString))
                    Case "amount"
                        dataObj.Add(amount)
                    Case "trandate"
                        dataObj.Add(transDate)
                    Case "datetoformat"
                        dataObj.Add(DateTime.Parse(CStr(exportrow.Cells("TranDate").Value)))
                    Case "refno"
                        dataObj.Add(refNo)
                    Case "AccountNumber"
                        dataObj.Add(preferenceRow.AccountNumber)
                    Case "bankmarket"
                        dataObj.Add(preferenceRow.RoutingNumber)
                    Case "bankaccountnumber"
                        accountNumber = Int64.Parse(preferenceRow.AccountNumber)
                        dataObj.Add(accountNumber)
                    Case "recordtype"
                        dataObj.Add(status)
                    Case "trantype"
                        dataObj.Add(status)
                    Case "voidedcheck"
                    Case "issuedcheck"
                    Case "payeergx"
                        dataObj.Add(Regex.Replace(exportrow.Cells("payee").Value.ToString, payeeRegEx, ""))
                    Case "payeeupper"
                        dataObj.Add(exportrow.Cells("payee").Value.ToString.ToUpper)


                    Case Else
                        dataObj.Add(exportrow.Cells(col).Value.ToString)

                End Select
            Next
            _line = String.Format(fixedRowFormat, dataObj.ToArray())
            ' With rowlength unset or 0 the line stays unpadded, and PadRight never shortens a
            ' longer line.
            _line = _line.PadRight(rowLength)

        Catch ex As Exception
            Logger.log.Error("Error creating a row from the mapping files. Exception: " & ex.Message)
            Throw
        End Try

        Return _line
    End Function

    ''' <summary>
    ''' Adds a row to ExportedChecks, copied from the grid row's cells and stamped with the file
    ''' name and the current time. The row is returned so the caller can delete it if the send
    ''' fails.
    ''' </summary>
    Public Function AddToExports(ByVal exportrow As UltraGridRow, ByVal filename As String) As PostivePayData.IsssedChecksRow
        Dim _newChecks As PostivePayData.IsssedChecksRow
        _newChecks = ExportedChecks.NewIsssedChecksRow

        _newChecks.Amount = exportrow.Cells("Amount").Value.ToString
        _newChecks.BankAccount = exportrow.Cells("AccountNumber").Value.ToString
        _newChecks.CheckNumber = exportrow.Cells("RefNo").Value.ToString
        _newChecks.CheckDate = exportrow.Cells("TranDate").Value.ToString
        _newChecks.RoutingNumber = exportrow.Cells("RoutingNumber").Value.ToString
        _newChecks.ExportFileName = filename
        _newChecks.ExportDate = DateTime.Now
        _newChecks.Payee = exportrow.Cells("Payee").Value
        ExportedChecks.AddIsssedChecksRow(_newChecks)
        Return _newChecks
    End Function
#End Region


    ''' <summary>
    ''' Check All: rows already exported or ignored are ticked only if the user answers Yes, and
    ''' every other row is ticked. Each row is committed, so AfterCellUpdate updates the totals as
    ''' it goes.
    ''' </summary>
    Private Sub ExportedTransactionsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles tsmiSelectAll.Click
        Dim choice As Boolean = False
        If MessageBox.Show("Do you want select exported transactions?", "Question", MessageBoxButtons.YesNo) = Windows.Forms.DialogResult.Yes Then
            choice = True
        End If

        For Each gRow As UltraGridRow In ugCheckData.Rows
            If gRow.Cells("Status").Value = "Already Exported" Or gRow.Cells("Status").Value = "Exported" Or gRow.Cells("Status").Value = "Already Ignored" Then
                gRow.Cells("Export").Value = choice
            Else
                gRow.Cells("Export").Value = True
            End If
            gRow.Update()
        Next

    End Sub

    ''' <summary>
    ''' Unticks and commits every row, which through AfterCellUpdate removes each ticked row from
    ''' the totals.
    ''' </summary>
    Private Sub UnselectAllToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles UnselectAllToolStripMenuItem.Click
        For Each gRow As UltraGridRow In ugCheckData.Rows
            'unselect all of them here so they are in sync.

            gRow.Cells("Export").Value = False
            gRow.Update()
        Next
    End Sub

    Private Sub tsmiExportedTransactions_Click(sender As Object, e As EventArgs) Handles tsmiExportedTransactions.Click
        fmExportedTransactions.Show()
    End Sub

    ''' <summary>
    ''' Hides the form instead of closing it, so FormClosed is not raised and the application keeps
    ''' running.
    ''' </summary>
    Private Sub tsmiNewFile_Click(sender As Object, e As EventArgs) Handles tsmiNewFile.Click
        Me.Hide()

    End Sub


    Private Sub ugCheckData_BeforeRowFilterChanged(sender As Object, e As BeforeRowFilterChangedEventArgs) Handles ugCheckData.BeforeRowFilterChanged
        ' Filtering runs synchronously, so AfterRowFilterChanged reads row visibility that has
        ' already been applied.
        e.ProcessMode = ProcessMode.Synchronous
    End Sub

    Private Sub ugCheckData_AfterRowFilterChanged(sender As Object, e As AfterRowFilterChangedEventArgs) Handles ugCheckData.AfterRowFilterChanged
        ' The totals are recomputed from the visible rows checked for export, which AfterCellUpdate
        ' then keeps up to date.
        _totalAmount = 0
        GVoidNumber = 0
        GIssuedNumber = 0
        For Each gRow As UltraGridRow In ugCheckData.Rows
            If Not gRow.IsFilteredOut And gRow.Cells("Export").Value Then
                _totalAmount += gRow.Cells("Amount").Value
                If gRow.Cells("Status").Value.ToString = "Check Issued" Then
                    GIssuedNumber += 1
                ElseIf gRow.Cells("Status").Value.ToString = "Check Voided" Then
                    GVoidNumber += 1
                End If
            End If
        Next
        lblAmountTotal.Text = FormatCurrency(_totalAmount, 2, , , )
        lblVoidedCheckNumber.Text = GVoidNumber.ToString
        lblIssuedChecksNumber.Text = GIssuedNumber.ToString
    End Sub

    Private Sub btnExport_ContextMenuChanged(sender As Object, e As EventArgs) Handles btnExport.ContextMenuChanged

    End Sub

    ''' <summary>
    ''' The menu text holds the toggle's state: text containing Hide means exported rows are
    ''' currently shown.
    ''' </summary>
    Private Sub tsmiShowExported_Click(sender As Object, e As EventArgs) Handles tsmiShowExported.Click
        If tsmiShowExported.Text.Contains("Hide") Then
            tsmiShowExported.Text = "Show Exported Checks"
            _showExported = False
        Else
            tsmiShowExported.Text = "Hide Exported Checks"
            _showExported = True
        End If
        SetRowFilter()
    End Sub

    ''' <summary>
    ''' Chooses the view filter from the two flags. With both off, Already Exported, Ignore Check
    ''' and Already Ignored rows are hidden. With only exported on, the two ignored statuses stay
    ''' hidden. With only ignored on, just Already Exported is hidden, and with both on every row
    ''' shows.
    ''' </summary>
    Private Sub SetRowFilter()
        If _showExported And _showIgnored Then
            _dvAcctTrans.RowFilter = ""
        ElseIf Not _showExported And Not _showIgnored Then
            _dvAcctTrans.RowFilter = "Status <> 'Already Exported' and Status <> 'Ignore Check' and Status <> 'Already Ignored'"
        ElseIf _showExported Then
            _dvAcctTrans.RowFilter = "Status <> 'Ignore Check' and Status <> 'Already Ignored'"
        ElseIf _showIgnored Then
            _dvAcctTrans.RowFilter = "Status <> 'Already Exported'"

        End If
    End Sub

    Private Sub ShowIgnoredToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ShowIgnoredToolStripMenuItem.Click
        If ShowIgnoredToolStripMenuItem.Text.Contains("Hide") Then
            ShowIgnoredToolStripMenuItem.Text = "Show Ignored Checks"
            _showIgnored = False
        Else
            ShowIgnoredToolStripMenuItem.Text = "Hide Ignored Checks"
            _showIgnored = True
        End If
        SetRowFilter()
    End Sub

    ''' <summary>
    ''' Selected rows that pass the status test are set to Ignore Check and ticked, so the next
    ''' export records them as ignored instead of writing them. The view filter is cleared while the
    ''' rows are walked and restored afterwards.
    ''' </summary>
    Private Sub IgnoreTransactionsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles IgnoreTransactionsToolStripMenuItem.Click
        Dim _filter As String = _dvAcctTrans.RowFilter

        _dvAcctTrans.RowFilter = ""

        For Each gRow As UltraGridRow In ugCheckData.Rows

            If gRow.Selected = True And (gRow.Cells("Status").Value Is "Check Issued" Or gRow.Cells("Status").Value Is "Check Voided") Then
                ' Unchecked first, so that the check leaves the issued or voided counter.
                gRow.Cells("Export").Value = False
                gRow.Cells("Status").Value = "Ignore Check"
                ' Ticking again adds the amount back to the total but no counter, since Ignore
                ' Check is neither issued nor voided.
                gRow.Cells("Export").Value = True
                gRow.Update()
            End If
        Next

        _dvAcctTrans.RowFilter = _filter
    End Sub

    Private Sub DropDownOpened(sender As Object, e As EventArgs) Handles tsddbtnTools.DropDownOpened, tsddbtnTransactions.DropDownOpened, tsbFile.DropDownOpened, tsddbtnHelp.DropDownOpened
    End Sub

    Private Sub DropDownClosed(sender As Object, e As EventArgs) Handles tsddbtnTools.DropDownClosed, tsddbtnTransactions.DropDownClosed, tsbFile.DropDownClosed, tsddbtnHelp.DropDownClosed
    End Sub

    Private Sub SelbemexSystemsHomeToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SelbemexSystemsHomeToolStripMenuItem.Click
        ShowHome()
    End Sub
End Class
