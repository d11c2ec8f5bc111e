Partial Class fmPositivePayReview
    Inherits System.Windows.Forms.Form

    Friend WithEvents lblIssuedChecksNumber As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents ToolStripStatusLabel1 As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents tlpSummary As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents UltraPanel2 As Infragistics.Win.Misc.UltraPanel
    Friend WithEvents tsLabel As System.Windows.Forms.ToolStripLabel
    Friend WithEvents tsbPref As System.Windows.Forms.ToolStripButton
    Friend WithEvents tsbRegInfo As System.Windows.Forms.ToolStripButton
    Friend WithEvents tsbAliasPref As System.Windows.Forms.ToolStripButton
    Friend WithEvents tsbAudit As System.Windows.Forms.ToolStripButton
    Friend WithEvents tsMain As System.Windows.Forms.ToolStrip
    Friend WithEvents tsbFile As System.Windows.Forms.ToolStripDropDownButton
    Friend WithEvents tsddbtnTransactions As System.Windows.Forms.ToolStripDropDownButton
    Friend WithEvents tsmiNewFile As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tsmiExit As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tsddbtnTools As System.Windows.Forms.ToolStripDropDownButton
    Friend WithEvents tsmiExportedTransactions As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tsddbtnHelp As System.Windows.Forms.ToolStripDropDownButton
    Friend WithEvents tsmiHelpHome As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents tsmiPurchase As System.Windows.Forms.ToolStripButton
    Friend WithEvents lblQBAcct As System.Windows.Forms.Label
    Friend WithEvents ugCheckData As Infragistics.Win.UltraWinGrid.UltraGrid
    Friend WithEvents scMain As System.Windows.Forms.SplitContainer
    Friend WithEvents btnExport As System.Windows.Forms.Button
    Friend WithEvents lblEndDate As System.Windows.Forms.Label
    Friend WithEvents lblStartDate As System.Windows.Forms.Label
    Friend WithEvents tsmiSelectAll As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents UnselectAllToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents lblAmountTotal As System.Windows.Forms.Label
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents TableLayoutPanel2 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents tsmiShowExported As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ShowIgnoredToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ContextMenuStrip1 As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents SelbemexSystemsHomeToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents IgnoreTransactionsToolStripMenuItem As ToolStripMenuItem
    Private components As System.ComponentModel.IContainer
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents lblVoidedCheckNumber As System.Windows.Forms.Label
    Friend WithEvents Label10 As System.Windows.Forms.Label

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim Appearance12 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim Appearance19 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim UltraGridBand1 As Infragistics.Win.UltraWinGrid.UltraGridBand = New Infragistics.Win.UltraWinGrid.UltraGridBand("Transactions", -1)
        Dim UltraGridColumn1 As Infragistics.Win.UltraWinGrid.UltraGridColumn = New Infragistics.Win.UltraWinGrid.UltraGridColumn("Import")
        Dim UltraGridColumn2 As Infragistics.Win.UltraWinGrid.UltraGridColumn = New Infragistics.Win.UltraWinGrid.UltraGridColumn("Status")
        Dim UltraGridColumn3 As Infragistics.Win.UltraWinGrid.UltraGridColumn = New Infragistics.Win.UltraWinGrid.UltraGridColumn("TranDate")
        Dim UltraGridColumn4 As Infragistics.Win.UltraWinGrid.UltraGridColumn = New Infragistics.Win.UltraWinGrid.UltraGridColumn("Amount")
        Dim Appearance16 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim UltraGridColumn11 As Infragistics.Win.UltraWinGrid.UltraGridColumn = New Infragistics.Win.UltraWinGrid.UltraGridColumn("RefNo")
        Dim UltraGridColumn12 As Infragistics.Win.UltraWinGrid.UltraGridColumn = New Infragistics.Win.UltraWinGrid.UltraGridColumn("Payee", 0)
        Dim UltraGridColumn13 As Infragistics.Win.UltraWinGrid.UltraGridColumn = New Infragistics.Win.UltraWinGrid.UltraGridColumn("Account", 1)
        Dim UltraGridColumn14 As Infragistics.Win.UltraWinGrid.UltraGridColumn = New Infragistics.Win.UltraWinGrid.UltraGridColumn("TranClass", 2)
        Dim UltraGridColumn15 As Infragistics.Win.UltraWinGrid.UltraGridColumn = New Infragistics.Win.UltraWinGrid.UltraGridColumn("Billable", 3)
        Dim UltraGridColumn16 As Infragistics.Win.UltraWinGrid.UltraGridColumn = New Infragistics.Win.UltraWinGrid.UltraGridColumn("Memo", 4)
        Dim UltraGridColumn17 As Infragistics.Win.UltraWinGrid.UltraGridColumn = New Infragistics.Win.UltraWinGrid.UltraGridColumn("ID", 5)
        Dim UltraGridColumn18 As Infragistics.Win.UltraWinGrid.UltraGridColumn = New Infragistics.Win.UltraWinGrid.UltraGridColumn("TranType", 6)
        Dim UltraGridColumn5 As Infragistics.Win.UltraWinGrid.UltraGridColumn = New Infragistics.Win.UltraWinGrid.UltraGridColumn("TxnID", 7)
        Dim UltraGridColumn6 As Infragistics.Win.UltraWinGrid.UltraGridColumn = New Infragistics.Win.UltraWinGrid.UltraGridColumn("Name", 8)
        Dim UltraGridColumn7 As Infragistics.Win.UltraWinGrid.UltraGridColumn = New Infragistics.Win.UltraWinGrid.UltraGridColumn("BankAcct", 9)
        Dim UltraGridColumn8 As Infragistics.Win.UltraWinGrid.UltraGridColumn = New Infragistics.Win.UltraWinGrid.UltraGridColumn("AcctSoftID", 10)
        Dim UltraGridColumn9 As Infragistics.Win.UltraWinGrid.UltraGridColumn = New Infragistics.Win.UltraWinGrid.UltraGridColumn("Message", 11)
        Dim UltraGridColumn10 As Infragistics.Win.UltraWinGrid.UltraGridColumn = New Infragistics.Win.UltraWinGrid.UltraGridColumn("AcctSoftMatchID", 12)
        Dim UltraGridColumn28 As Infragistics.Win.UltraWinGrid.UltraGridColumn = New Infragistics.Win.UltraWinGrid.UltraGridColumn("CustomerJob", 13)
        Dim UltraGridColumn29 As Infragistics.Win.UltraWinGrid.UltraGridColumn = New Infragistics.Win.UltraWinGrid.UltraGridColumn("ParentID", 14)
        Dim UltraGridColumn30 As Infragistics.Win.UltraWinGrid.UltraGridColumn = New Infragistics.Win.UltraWinGrid.UltraGridColumn("ClearStatus", 15)
        Dim UltraGridColumn31 As Infragistics.Win.UltraWinGrid.UltraGridColumn = New Infragistics.Win.UltraWinGrid.UltraGridColumn("TranItems", 16)
        Dim UltraGridColumn32 As Infragistics.Win.UltraWinGrid.UltraGridColumn = New Infragistics.Win.UltraWinGrid.UltraGridColumn("AutoApply", 17)
        Dim UltraGridColumn33 As Infragistics.Win.UltraWinGrid.UltraGridColumn = New Infragistics.Win.UltraWinGrid.UltraGridColumn("ToBePrinted", 18)
        Dim UltraGridColumn34 As Infragistics.Win.UltraWinGrid.UltraGridColumn = New Infragistics.Win.UltraWinGrid.UltraGridColumn("Delete", 19)
        Dim UltraGridColumn35 As Infragistics.Win.UltraWinGrid.UltraGridColumn = New Infragistics.Win.UltraWinGrid.UltraGridColumn("Export", 20)
        Dim UltraGridColumn36 As Infragistics.Win.UltraWinGrid.UltraGridColumn = New Infragistics.Win.UltraWinGrid.UltraGridColumn("RoutingNumber", 21)
        Dim UltraGridColumn37 As Infragistics.Win.UltraWinGrid.UltraGridColumn = New Infragistics.Win.UltraWinGrid.UltraGridColumn("AccountNumber", 22)
        Dim Appearance20 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim Appearance14 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim Appearance15 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim Appearance3 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim Appearance2 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim Appearance5 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim Appearance4 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim Appearance9 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim Appearance8 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim Appearance1 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim Appearance13 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim Appearance6 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim Appearance7 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim Appearance10 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(fmPositivePayReview))
        Me.tlpSummary = New System.Windows.Forms.TableLayoutPanel()
        Me.lblQBAcct = New System.Windows.Forms.Label()
        Me.lblStartDate = New System.Windows.Forms.Label()
        Me.lblEndDate = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.lblIssuedChecksNumber = New System.Windows.Forms.Label()
        Me.lblVoidedCheckNumber = New System.Windows.Forms.Label()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.lblAmountTotal = New System.Windows.Forms.Label()
        Me.ToolStripStatusLabel1 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.UltraPanel2 = New Infragistics.Win.Misc.UltraPanel()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.ugCheckData = New Infragistics.Win.UltraWinGrid.UltraGrid()
        Me.ContextMenuStrip1 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.IgnoreTransactionsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.tsLabel = New System.Windows.Forms.ToolStripLabel()
        Me.tsbPref = New System.Windows.Forms.ToolStripButton()
        Me.tsbRegInfo = New System.Windows.Forms.ToolStripButton()
        Me.tsbAliasPref = New System.Windows.Forms.ToolStripButton()
        Me.tsbAudit = New System.Windows.Forms.ToolStripButton()
        Me.tsMain = New System.Windows.Forms.ToolStrip()
        Me.tsbFile = New System.Windows.Forms.ToolStripDropDownButton()
        Me.tsmiNewFile = New System.Windows.Forms.ToolStripMenuItem()
        Me.tsmiExit = New System.Windows.Forms.ToolStripMenuItem()
        Me.tsddbtnTransactions = New System.Windows.Forms.ToolStripDropDownButton()
        Me.tsmiSelectAll = New System.Windows.Forms.ToolStripMenuItem()
        Me.UnselectAllToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.tsmiShowExported = New System.Windows.Forms.ToolStripMenuItem()
        Me.ShowIgnoredToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.tsddbtnTools = New System.Windows.Forms.ToolStripDropDownButton()
        Me.tsmiExportedTransactions = New System.Windows.Forms.ToolStripMenuItem()
        Me.tsddbtnHelp = New System.Windows.Forms.ToolStripDropDownButton()
        Me.tsmiHelpHome = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.tsmiPurchase = New System.Windows.Forms.ToolStripButton()
        Me.scMain = New System.Windows.Forms.SplitContainer()
        Me.TableLayoutPanel2 = New System.Windows.Forms.TableLayoutPanel()
        Me.btnExport = New System.Windows.Forms.Button()
        Me.SelbemexSystemsHomeToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.tlpSummary.SuspendLayout()
        Me.UltraPanel2.ClientArea.SuspendLayout()
        Me.UltraPanel2.SuspendLayout()
        Me.TableLayoutPanel1.SuspendLayout()
        CType(Me.ugCheckData, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.ContextMenuStrip1.SuspendLayout()
        Me.tsMain.SuspendLayout()
        CType(Me.scMain, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.scMain.Panel1.SuspendLayout()
        Me.scMain.Panel2.SuspendLayout()
        Me.scMain.SuspendLayout()
        Me.TableLayoutPanel2.SuspendLayout()
        Me.SuspendLayout()
        '
        'tlpSummary
        '
        Me.tlpSummary.BackColor = System.Drawing.Color.White
        Me.tlpSummary.ColumnCount = 10
        Me.tlpSummary.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 79.0!))
        Me.tlpSummary.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 88.0!))
        Me.tlpSummary.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 80.0!))
        Me.tlpSummary.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 105.0!))
        Me.tlpSummary.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 130.0!))
        Me.tlpSummary.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 129.0!))
        Me.tlpSummary.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 60.0!))
        Me.tlpSummary.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 89.0!))
        Me.tlpSummary.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 92.0!))
        Me.tlpSummary.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tlpSummary.Controls.Add(Me.lblQBAcct, 0, 0)
        Me.tlpSummary.Controls.Add(Me.lblStartDate, 8, 0)
        Me.tlpSummary.Controls.Add(Me.lblEndDate, 8, 1)
        Me.tlpSummary.Controls.Add(Me.Label2, 7, 0)
        Me.tlpSummary.Controls.Add(Me.Label4, 7, 1)
        Me.tlpSummary.Controls.Add(Me.lblIssuedChecksNumber, 6, 0)
        Me.tlpSummary.Controls.Add(Me.lblVoidedCheckNumber, 6, 1)
        Me.tlpSummary.Controls.Add(Me.Label10, 5, 1)
        Me.tlpSummary.Controls.Add(Me.Label5, 5, 0)
        Me.tlpSummary.Controls.Add(Me.Label3, 3, 0)
        Me.tlpSummary.Controls.Add(Me.lblAmountTotal, 4, 0)
        Me.tlpSummary.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlpSummary.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tlpSummary.Location = New System.Drawing.Point(3, 3)
        Me.tlpSummary.Name = "tlpSummary"
        Me.tlpSummary.RowCount = 3
        Me.tlpSummary.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 30.0!))
        Me.tlpSummary.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 31.0!))
        Me.tlpSummary.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tlpSummary.Size = New System.Drawing.Size(1242, 66)
        Me.tlpSummary.TabIndex = 35
        '
        'lblQBAcct
        '
        Me.lblQBAcct.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.lblQBAcct.BackColor = System.Drawing.Color.Transparent
        Me.tlpSummary.SetColumnSpan(Me.lblQBAcct, 3)
        Me.lblQBAcct.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblQBAcct.ForeColor = System.Drawing.Color.Black
        Me.lblQBAcct.Location = New System.Drawing.Point(3, 7)
        Me.lblQBAcct.Name = "lblQBAcct"
        Me.lblQBAcct.Size = New System.Drawing.Size(240, 16)
        Me.lblQBAcct.TabIndex = 36
        Me.lblQBAcct.Text = "Issued Checks for {0}"
        Me.lblQBAcct.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblStartDate
        '
        Me.lblStartDate.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.lblStartDate.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.2!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblStartDate.Location = New System.Drawing.Point(763, 7)
        Me.lblStartDate.Name = "lblStartDate"
        Me.lblStartDate.Size = New System.Drawing.Size(86, 16)
        Me.lblStartDate.TabIndex = 42
        Me.lblStartDate.Text = "12/99/0000"
        Me.lblStartDate.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblEndDate
        '
        Me.lblEndDate.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.lblEndDate.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.2!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblEndDate.Location = New System.Drawing.Point(763, 37)
        Me.lblEndDate.Name = "lblEndDate"
        Me.lblEndDate.Size = New System.Drawing.Size(86, 16)
        Me.lblEndDate.TabIndex = 41
        Me.lblEndDate.Text = "12/99/0000"
        Me.lblEndDate.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label2
        '
        Me.Label2.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.Label2.BackColor = System.Drawing.Color.Transparent
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.2!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.ForeColor = System.Drawing.Color.DimGray
        Me.Label2.Location = New System.Drawing.Point(674, 7)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(83, 16)
        Me.Label2.TabIndex = 8
        Me.Label2.Text = "Start Date:"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label4
        '
        Me.Label4.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.Label4.BackColor = System.Drawing.Color.Transparent
        Me.Label4.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.2!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.ForeColor = System.Drawing.Color.DimGray
        Me.Label4.Location = New System.Drawing.Point(674, 37)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(82, 16)
        Me.Label4.TabIndex = 10
        Me.Label4.Text = "End Date:"
        Me.Label4.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblIssuedChecksNumber
        '
        Me.lblIssuedChecksNumber.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.lblIssuedChecksNumber.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.2!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblIssuedChecksNumber.Location = New System.Drawing.Point(614, 7)
        Me.lblIssuedChecksNumber.Name = "lblIssuedChecksNumber"
        Me.lblIssuedChecksNumber.Size = New System.Drawing.Size(54, 16)
        Me.lblIssuedChecksNumber.TabIndex = 21
        Me.lblIssuedChecksNumber.Text = "1,000"
        Me.lblIssuedChecksNumber.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblVoidedCheckNumber
        '
        Me.lblVoidedCheckNumber.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.lblVoidedCheckNumber.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.2!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblVoidedCheckNumber.Location = New System.Drawing.Point(614, 37)
        Me.lblVoidedCheckNumber.Name = "lblVoidedCheckNumber"
        Me.lblVoidedCheckNumber.Size = New System.Drawing.Size(54, 16)
        Me.lblVoidedCheckNumber.TabIndex = 23
        Me.lblVoidedCheckNumber.Text = "1,000"
        Me.lblVoidedCheckNumber.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label10
        '
        Me.Label10.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.Label10.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.2!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label10.ForeColor = System.Drawing.Color.DimGray
        Me.Label10.Location = New System.Drawing.Point(485, 37)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(54, 16)
        Me.Label10.TabIndex = 22
        Me.Label10.Text = "Voided Checks:"
        Me.Label10.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label5
        '
        Me.Label5.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.Label5.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.2!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.ForeColor = System.Drawing.Color.DimGray
        Me.Label5.Location = New System.Drawing.Point(485, 7)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(123, 16)
        Me.Label5.TabIndex = 20
        Me.Label5.Text = "Issued Checks:"
        Me.Label5.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label3
        '
        Me.Label3.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.Label3.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.2!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.ForeColor = System.Drawing.Color.DimGray
        Me.Label3.Location = New System.Drawing.Point(250, 7)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(99, 16)
        Me.Label3.TabIndex = 45
        Me.Label3.Text = "Issued Total:"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblAmountTotal
        '
        Me.lblAmountTotal.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.lblAmountTotal.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.2!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblAmountTotal.Location = New System.Drawing.Point(355, 7)
        Me.lblAmountTotal.Name = "lblAmountTotal"
        Me.lblAmountTotal.Size = New System.Drawing.Size(107, 16)
        Me.lblAmountTotal.TabIndex = 46
        Me.lblAmountTotal.Text = "$99,999,999.00"
        Me.lblAmountTotal.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'ToolStripStatusLabel1
        '
        Me.ToolStripStatusLabel1.Name = "ToolStripStatusLabel1"
        Me.ToolStripStatusLabel1.Size = New System.Drawing.Size(0, 17)
        '
        'UltraPanel2
        '
        Appearance12.BackColor2 = System.Drawing.SystemColors.ControlLight
        Appearance12.BackGradientStyle = Infragistics.Win.GradientStyle.Vertical
        Me.UltraPanel2.Appearance = Appearance12
        Me.UltraPanel2.BorderStyle = Infragistics.Win.UIElementBorderStyle.Rounded4
        '
        'UltraPanel2.ClientArea
        '
        Me.UltraPanel2.ClientArea.Controls.Add(Me.TableLayoutPanel1)
        Me.UltraPanel2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.UltraPanel2.Location = New System.Drawing.Point(20, 20)
        Me.UltraPanel2.Name = "UltraPanel2"
        Me.UltraPanel2.Size = New System.Drawing.Size(1252, 393)
        Me.UltraPanel2.TabIndex = 37
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.BackColor = System.Drawing.Color.Transparent
        Me.TableLayoutPanel1.ColumnCount = 1
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.tlpSummary, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.ugCheckData, 0, 1)
        Me.TableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(0, 0)
        Me.TableLayoutPanel1.Margin = New System.Windows.Forms.Padding(7)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 2
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 72.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(1248, 389)
        Me.TableLayoutPanel1.TabIndex = 40
        '
        'ugCheckData
        '
        Me.ugCheckData.ContextMenuStrip = Me.ContextMenuStrip1
        Appearance20.BackColor = System.Drawing.SystemColors.Window
        Appearance20.BorderColor = System.Drawing.SystemColors.InactiveCaption
        Me.ugCheckData.DisplayLayout.Appearance = Appearance20
        Me.ugCheckData.DisplayLayout.AutoFitStyle = Infragistics.Win.UltraWinGrid.AutoFitStyle.ResizeAllColumns
        UltraGridColumn1.Header.Caption = "Export?"
        UltraGridColumn1.Header.VisiblePosition = 1
        UltraGridColumn1.Hidden = True
        UltraGridColumn1.Style = Infragistics.Win.UltraWinGrid.ColumnStyle.CheckBox
        UltraGridColumn1.Width = 32
        UltraGridColumn2.CellActivation = Infragistics.Win.UltraWinGrid.Activation.NoEdit
        UltraGridColumn2.CellMultiLine = Infragistics.Win.DefaultableBoolean.[True]
        UltraGridColumn2.Header.VisiblePosition = 2
        UltraGridColumn2.Width = 174
        UltraGridColumn3.CellActivation = Infragistics.Win.UltraWinGrid.Activation.NoEdit
        UltraGridColumn3.Header.Caption = "Date"
        UltraGridColumn3.Header.VisiblePosition = 4
        UltraGridColumn3.Width = 113
        UltraGridColumn4.AllowGroupBy = Infragistics.Win.DefaultableBoolean.[False]
        UltraGridColumn4.AutoCompleteMode = Infragistics.Win.AutoCompleteMode.None
        UltraGridColumn4.CellActivation = Infragistics.Win.UltraWinGrid.Activation.NoEdit
        Appearance16.TextHAlignAsString = "Right"
        UltraGridColumn4.CellAppearance = Appearance16
        UltraGridColumn4.Header.VisiblePosition = 5
        UltraGridColumn4.Width = 140
        UltraGridColumn11.Header.Caption = "Ref"
        UltraGridColumn11.Header.VisiblePosition = 7
        UltraGridColumn11.Width = 83
        UltraGridColumn12.CellActivation = Infragistics.Win.UltraWinGrid.Activation.NoEdit
        UltraGridColumn12.Header.VisiblePosition = 8
        UltraGridColumn12.Width = 377
        UltraGridColumn13.AutoCompleteMode = Infragistics.Win.AutoCompleteMode.SuggestAppend
        UltraGridColumn13.CellActivation = Infragistics.Win.UltraWinGrid.Activation.NoEdit
        UltraGridColumn13.Header.VisiblePosition = 9
        UltraGridColumn13.Hidden = True
        UltraGridColumn13.Style = Infragistics.Win.UltraWinGrid.ColumnStyle.CheckBox
        UltraGridColumn13.Width = 184
        UltraGridColumn14.CellActivation = Infragistics.Win.UltraWinGrid.Activation.NoEdit
        UltraGridColumn14.Header.Caption = "Class"
        UltraGridColumn14.Header.VisiblePosition = 10
        UltraGridColumn14.Hidden = True
        UltraGridColumn14.Width = 90
        UltraGridColumn15.CellActivation = Infragistics.Win.UltraWinGrid.Activation.NoEdit
        UltraGridColumn15.Header.VisiblePosition = 11
        UltraGridColumn15.Hidden = True
        UltraGridColumn15.Width = 75
        UltraGridColumn16.CellActivation = Infragistics.Win.UltraWinGrid.Activation.NoEdit
        UltraGridColumn16.Header.VisiblePosition = 13
        UltraGridColumn16.Hidden = True
        UltraGridColumn16.Width = 222
        UltraGridColumn17.Header.VisiblePosition = 14
        UltraGridColumn17.Hidden = True
        UltraGridColumn18.Header.VisiblePosition = 6
        UltraGridColumn18.Hidden = True
        UltraGridColumn18.Width = 84
        UltraGridColumn5.Header.VisiblePosition = 15
        UltraGridColumn5.Hidden = True
        UltraGridColumn6.Header.VisiblePosition = 16
        UltraGridColumn6.Hidden = True
        UltraGridColumn7.Header.VisiblePosition = 17
        UltraGridColumn7.Hidden = True
        UltraGridColumn8.Header.VisiblePosition = 18
        UltraGridColumn8.Hidden = True
        UltraGridColumn9.Header.VisiblePosition = 3
        UltraGridColumn9.Width = 266
        UltraGridColumn10.Header.VisiblePosition = 19
        UltraGridColumn10.Hidden = True
        UltraGridColumn28.Header.VisiblePosition = 12
        UltraGridColumn28.Hidden = True
        UltraGridColumn29.Header.VisiblePosition = 20
        UltraGridColumn29.Hidden = True
        UltraGridColumn30.Header.VisiblePosition = 21
        UltraGridColumn30.Hidden = True
        UltraGridColumn31.Header.VisiblePosition = 22
        UltraGridColumn31.Hidden = True
        UltraGridColumn32.Header.VisiblePosition = 23
        UltraGridColumn32.Hidden = True
        UltraGridColumn33.Header.VisiblePosition = 24
        UltraGridColumn33.Hidden = True
        UltraGridColumn34.Header.VisiblePosition = 25
        UltraGridColumn34.Hidden = True
        UltraGridColumn35.DataType = GetType(Boolean)
        UltraGridColumn35.Header.Caption = "Export?"
        UltraGridColumn35.Header.VisiblePosition = 0
        UltraGridColumn35.Width = 68
        UltraGridColumn36.Header.VisiblePosition = 26
        UltraGridColumn36.Hidden = True
        UltraGridColumn36.Width = 100
        UltraGridColumn37.Header.VisiblePosition = 27
        UltraGridColumn37.Hidden = True
        UltraGridColumn37.Width = 100
        UltraGridBand1.Columns.AddRange(New Object() {UltraGridColumn1, UltraGridColumn2, UltraGridColumn3, UltraGridColumn4, UltraGridColumn11, UltraGridColumn12, UltraGridColumn13, UltraGridColumn14, UltraGridColumn15, UltraGridColumn16, UltraGridColumn17, UltraGridColumn18, UltraGridColumn5, UltraGridColumn6, UltraGridColumn7, UltraGridColumn8, UltraGridColumn9, UltraGridColumn10, UltraGridColumn28, UltraGridColumn29, UltraGridColumn30, UltraGridColumn31, UltraGridColumn32, UltraGridColumn33, UltraGridColumn34, UltraGridColumn35, UltraGridColumn36, UltraGridColumn37})
        Appearance19.FontData.BoldAsString = "False"
        Appearance19.TextHAlignAsString = "Center"
        UltraGridBand1.Header.Appearance = Appearance19
        UltraGridBand1.Override.BorderStyleCell = Infragistics.Win.UIElementBorderStyle.Solid
        UltraGridBand1.Override.BorderStyleRow = Infragistics.Win.UIElementBorderStyle.Solid
        Appearance14.FontData.BoldAsString = "False"
        Appearance14.TextHAlignAsString = "Center"
        UltraGridBand1.Override.HeaderAppearance = Appearance14
        Me.ugCheckData.DisplayLayout.BandsSerializer.Add(UltraGridBand1)
        Me.ugCheckData.DisplayLayout.BorderStyle = Infragistics.Win.UIElementBorderStyle.Solid
        Me.ugCheckData.DisplayLayout.CaptionVisible = Infragistics.Win.DefaultableBoolean.[False]
        Appearance15.BackColor = System.Drawing.SystemColors.ActiveBorder
        Appearance15.BackColor2 = System.Drawing.SystemColors.ControlDark
        Appearance15.BackGradientStyle = Infragistics.Win.GradientStyle.Vertical
        Appearance15.BorderColor = System.Drawing.SystemColors.Window
        Me.ugCheckData.DisplayLayout.GroupByBox.Appearance = Appearance15
        Appearance3.ForeColor = System.Drawing.SystemColors.GrayText
        Me.ugCheckData.DisplayLayout.GroupByBox.BandLabelAppearance = Appearance3
        Me.ugCheckData.DisplayLayout.GroupByBox.BorderStyle = Infragistics.Win.UIElementBorderStyle.Solid
        Me.ugCheckData.DisplayLayout.GroupByBox.Hidden = True
        Appearance2.BackColor = System.Drawing.SystemColors.ControlLightLight
        Appearance2.BackColor2 = System.Drawing.SystemColors.Control
        Appearance2.BackGradientStyle = Infragistics.Win.GradientStyle.Horizontal
        Appearance2.ForeColor = System.Drawing.SystemColors.GrayText
        Me.ugCheckData.DisplayLayout.GroupByBox.PromptAppearance = Appearance2
        Me.ugCheckData.DisplayLayout.MaxColScrollRegions = 1
        Me.ugCheckData.DisplayLayout.MaxRowScrollRegions = 1
        Appearance5.BackColor = System.Drawing.SystemColors.Window
        Appearance5.ForeColor = System.Drawing.SystemColors.ControlText
        Me.ugCheckData.DisplayLayout.Override.ActiveCellAppearance = Appearance5
        Appearance4.BackColor = System.Drawing.SystemColors.Highlight
        Appearance4.ForeColor = System.Drawing.SystemColors.HighlightText
        Me.ugCheckData.DisplayLayout.Override.ActiveRowAppearance = Appearance4
        Me.ugCheckData.DisplayLayout.Override.AllowAddNew = Infragistics.Win.UltraWinGrid.AllowAddNew.No
        Me.ugCheckData.DisplayLayout.Override.AllowColMoving = Infragistics.Win.UltraWinGrid.AllowColMoving.WithinGroup
        Me.ugCheckData.DisplayLayout.Override.AllowDelete = Infragistics.Win.DefaultableBoolean.[False]
        Me.ugCheckData.DisplayLayout.Override.AllowRowFiltering = Infragistics.Win.DefaultableBoolean.[True]
        Me.ugCheckData.DisplayLayout.Override.BorderStyleCell = Infragistics.Win.UIElementBorderStyle.Dotted
        Me.ugCheckData.DisplayLayout.Override.BorderStyleRow = Infragistics.Win.UIElementBorderStyle.Dotted
        Appearance9.BackColor = System.Drawing.SystemColors.Window
        Me.ugCheckData.DisplayLayout.Override.CardAreaAppearance = Appearance9
        Appearance8.BorderColor = System.Drawing.Color.Silver
        Appearance8.TextTrimming = Infragistics.Win.TextTrimming.EllipsisCharacter
        Me.ugCheckData.DisplayLayout.Override.CellAppearance = Appearance8
        Me.ugCheckData.DisplayLayout.Override.CellClickAction = Infragistics.Win.UltraWinGrid.CellClickAction.EditAndSelectText
        Me.ugCheckData.DisplayLayout.Override.CellPadding = 0
        Appearance1.BackColor = System.Drawing.SystemColors.Control
        Appearance1.BackColor2 = System.Drawing.SystemColors.ControlDark
        Appearance1.BackGradientAlignment = Infragistics.Win.GradientAlignment.Element
        Appearance1.BackGradientStyle = Infragistics.Win.GradientStyle.Horizontal
        Appearance1.BorderColor = System.Drawing.SystemColors.Window
        Me.ugCheckData.DisplayLayout.Override.GroupByRowAppearance = Appearance1
        Appearance13.TextHAlignAsString = "Left"
        Me.ugCheckData.DisplayLayout.Override.HeaderAppearance = Appearance13
        Me.ugCheckData.DisplayLayout.Override.HeaderClickAction = Infragistics.Win.UltraWinGrid.HeaderClickAction.SortMulti
        Me.ugCheckData.DisplayLayout.Override.HeaderStyle = Infragistics.Win.HeaderStyle.WindowsXPCommand
        Appearance6.BackColor = System.Drawing.Color.FromArgb(CType(CType(247, Byte), Integer), CType(CType(243, Byte), Integer), CType(CType(239, Byte), Integer))
        Me.ugCheckData.DisplayLayout.Override.RowAlternateAppearance = Appearance6
        Appearance7.BackColor = System.Drawing.SystemColors.Window
        Appearance7.BorderColor = System.Drawing.Color.Silver
        Me.ugCheckData.DisplayLayout.Override.RowAppearance = Appearance7
        Me.ugCheckData.DisplayLayout.Override.RowSelectors = Infragistics.Win.DefaultableBoolean.[True]
        Me.ugCheckData.DisplayLayout.Override.SelectTypeRow = Infragistics.Win.UltraWinGrid.SelectType.Extended
        Me.ugCheckData.DisplayLayout.Override.SummaryDisplayArea = Infragistics.Win.UltraWinGrid.SummaryDisplayAreas.BottomFixed
        Appearance10.BackColor = System.Drawing.SystemColors.ControlLight
        Me.ugCheckData.DisplayLayout.Override.TemplateAddRowAppearance = Appearance10
        Me.ugCheckData.DisplayLayout.ScrollBounds = Infragistics.Win.UltraWinGrid.ScrollBounds.ScrollToFill
        Me.ugCheckData.DisplayLayout.ScrollStyle = Infragistics.Win.UltraWinGrid.ScrollStyle.Immediate
        Me.ugCheckData.DisplayLayout.ViewStyle = Infragistics.Win.UltraWinGrid.ViewStyle.SingleBand
        Me.ugCheckData.DisplayLayout.ViewStyleBand = Infragistics.Win.UltraWinGrid.ViewStyleBand.OutlookGroupBy
        Me.ugCheckData.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ugCheckData.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.2!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ugCheckData.Location = New System.Drawing.Point(3, 75)
        Me.ugCheckData.Name = "ugCheckData"
        Me.ugCheckData.Size = New System.Drawing.Size(1242, 311)
        Me.ugCheckData.TabIndex = 39
        Me.ugCheckData.Text = "UltraGrid1"
        '
        'ContextMenuStrip1
        '
        Me.ContextMenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.IgnoreTransactionsToolStripMenuItem})
        Me.ContextMenuStrip1.Name = "ContextMenuStrip1"
        Me.ContextMenuStrip1.Size = New System.Drawing.Size(177, 26)
        '
        'IgnoreTransactionsToolStripMenuItem
        '
        Me.IgnoreTransactionsToolStripMenuItem.Name = "IgnoreTransactionsToolStripMenuItem"
        Me.IgnoreTransactionsToolStripMenuItem.Size = New System.Drawing.Size(176, 22)
        Me.IgnoreTransactionsToolStripMenuItem.Text = "Ignore Transactions"
        '
        'tsLabel
        '
        Me.tsLabel.AutoSize = False
        Me.tsLabel.BackColor = System.Drawing.Color.Transparent
        Me.tsLabel.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.tsLabel.Font = New System.Drawing.Font("Tahoma", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tsLabel.Name = "tsLabel"
        Me.tsLabel.Size = New System.Drawing.Size(200, 44)
        Me.tsLabel.Text = "Import Transactions"
        '
        'tsbPref
        '
        Me.tsbPref.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.tsbPref.Image = CType(resources.GetObject("tsbPref.Image"), System.Drawing.Image)
        Me.tsbPref.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsbPref.Name = "tsbPref"
        Me.tsbPref.Size = New System.Drawing.Size(72, 29)
        Me.tsbPref.Text = "Preferences"
        Me.tsbPref.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        '
        'tsbRegInfo
        '
        Me.tsbRegInfo.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.tsbRegInfo.Image = CType(resources.GetObject("tsbRegInfo.Image"), System.Drawing.Image)
        Me.tsbRegInfo.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsbRegInfo.Name = "tsbRegInfo"
        Me.tsbRegInfo.Size = New System.Drawing.Size(98, 29)
        Me.tsbRegInfo.Text = "Registration Info"
        Me.tsbRegInfo.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        '
        'tsbAliasPref
        '
        Me.tsbAliasPref.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.tsbAliasPref.Image = CType(resources.GetObject("tsbAliasPref.Image"), System.Drawing.Image)
        Me.tsbAliasPref.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsbAliasPref.Name = "tsbAliasPref"
        Me.tsbAliasPref.Size = New System.Drawing.Size(100, 29)
        Me.tsbAliasPref.Text = "Alias Preferences"
        Me.tsbAliasPref.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        '
        'tsbAudit
        '
        Me.tsbAudit.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.tsbAudit.Image = CType(resources.GetObject("tsbAudit.Image"), System.Drawing.Image)
        Me.tsbAudit.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsbAudit.Name = "tsbAudit"
        Me.tsbAudit.Size = New System.Drawing.Size(63, 29)
        Me.tsbAudit.Text = "Audit Log"
        Me.tsbAudit.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        '
        'tsMain
        '
        Me.tsMain.AutoSize = False
        Me.tsMain.BackColor = System.Drawing.Color.Transparent
        Me.tsMain.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.tsMain.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.tsMain.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsbFile, Me.tsddbtnTransactions, Me.tsddbtnTools, Me.tsddbtnHelp, Me.tsmiPurchase})
        Me.tsMain.Location = New System.Drawing.Point(0, 0)
        Me.tsMain.Name = "tsMain"
        Me.tsMain.Padding = New System.Windows.Forms.Padding(10, 0, 10, 0)
        Me.tsMain.RenderMode = System.Windows.Forms.ToolStripRenderMode.System
        Me.tsMain.Size = New System.Drawing.Size(1292, 44)
        Me.tsMain.TabIndex = 40
        Me.tsMain.Text = "ToolStrip1"
        '
        'tsbFile
        '
        Me.tsbFile.AutoSize = False
        Me.tsbFile.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.tsbFile.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsmiNewFile, Me.tsmiExit})
        Me.tsbFile.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.2!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tsbFile.Image = CType(resources.GetObject("tsbFile.Image"), System.Drawing.Image)
        Me.tsbFile.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsbFile.Name = "tsbFile"
        Me.tsbFile.Padding = New System.Windows.Forms.Padding(5, 0, 5, 0)
        Me.tsbFile.Size = New System.Drawing.Size(90, 29)
        Me.tsbFile.Text = "File"
        '
        'tsmiNewFile
        '
        Me.tsmiNewFile.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.tsmiNewFile.Name = "tsmiNewFile"
        Me.tsmiNewFile.Size = New System.Drawing.Size(193, 22)
        Me.tsmiNewFile.Text = "Create New Export"
        '
        'tsmiExit
        '
        Me.tsmiExit.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.tsmiExit.Name = "tsmiExit"
        Me.tsmiExit.Size = New System.Drawing.Size(193, 22)
        Me.tsmiExit.Text = "Exit"
        Me.tsmiExit.ToolTipText = "Exit the application"
        '
        'tsddbtnTransactions
        '
        Me.tsddbtnTransactions.AutoSize = False
        Me.tsddbtnTransactions.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.tsddbtnTransactions.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsmiSelectAll, Me.UnselectAllToolStripMenuItem, Me.tsmiShowExported, Me.ShowIgnoredToolStripMenuItem})
        Me.tsddbtnTransactions.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.2!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tsddbtnTransactions.Image = CType(resources.GetObject("tsddbtnTransactions.Image"), System.Drawing.Image)
        Me.tsddbtnTransactions.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsddbtnTransactions.Name = "tsddbtnTransactions"
        Me.tsddbtnTransactions.Size = New System.Drawing.Size(95, 29)
        Me.tsddbtnTransactions.Text = "Transactions"
        Me.tsddbtnTransactions.ToolTipText = "Transactions"
        '
        'tsmiSelectAll
        '
        Me.tsmiSelectAll.Name = "tsmiSelectAll"
        Me.tsmiSelectAll.Size = New System.Drawing.Size(220, 22)
        Me.tsmiSelectAll.Text = "Check All for Export"
        '
        'UnselectAllToolStripMenuItem
        '
        Me.UnselectAllToolStripMenuItem.Name = "UnselectAllToolStripMenuItem"
        Me.UnselectAllToolStripMenuItem.Size = New System.Drawing.Size(220, 22)
        Me.UnselectAllToolStripMenuItem.Text = "Uncheck All for Export"
        '
        'tsmiShowExported
        '
        Me.tsmiShowExported.Name = "tsmiShowExported"
        Me.tsmiShowExported.Size = New System.Drawing.Size(220, 22)
        Me.tsmiShowExported.Text = "Show Exported Checks"
        '
        'ShowIgnoredToolStripMenuItem
        '
        Me.ShowIgnoredToolStripMenuItem.Name = "ShowIgnoredToolStripMenuItem"
        Me.ShowIgnoredToolStripMenuItem.Size = New System.Drawing.Size(220, 22)
        Me.ShowIgnoredToolStripMenuItem.Text = "Show Ignored"
        '
        'tsddbtnTools
        '
        Me.tsddbtnTools.AutoSize = False
        Me.tsddbtnTools.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.tsddbtnTools.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsmiExportedTransactions})
        Me.tsddbtnTools.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.2!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tsddbtnTools.Image = CType(resources.GetObject("tsddbtnTools.Image"), System.Drawing.Image)
        Me.tsddbtnTools.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsddbtnTools.Name = "tsddbtnTools"
        Me.tsddbtnTools.Padding = New System.Windows.Forms.Padding(5, 0, 5, 0)
        Me.tsddbtnTools.Size = New System.Drawing.Size(90, 29)
        Me.tsddbtnTools.Text = "Tools"
        '
        'tsmiExportedTransactions
        '
        Me.tsmiExportedTransactions.Name = "tsmiExportedTransactions"
        Me.tsmiExportedTransactions.Size = New System.Drawing.Size(218, 22)
        Me.tsmiExportedTransactions.Text = "Exported Transactions"
        Me.tsmiExportedTransactions.ToolTipText = "Add, Modify and Delete Aliases"
        '
        'tsddbtnHelp
        '
        Me.tsddbtnHelp.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.tsddbtnHelp.AutoSize = False
        Me.tsddbtnHelp.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.tsddbtnHelp.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsmiHelpHome, Me.ToolStripSeparator2, Me.SelbemexSystemsHomeToolStripMenuItem})
        Me.tsddbtnHelp.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.2!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tsddbtnHelp.Image = CType(resources.GetObject("tsddbtnHelp.Image"), System.Drawing.Image)
        Me.tsddbtnHelp.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsddbtnHelp.Name = "tsddbtnHelp"
        Me.tsddbtnHelp.Padding = New System.Windows.Forms.Padding(5, 0, 5, 0)
        Me.tsddbtnHelp.Size = New System.Drawing.Size(90, 29)
        Me.tsddbtnHelp.Text = "Help"
        '
        'tsmiHelpHome
        '
        Me.tsmiHelpHome.Name = "tsmiHelpHome"
        Me.tsmiHelpHome.Size = New System.Drawing.Size(226, 22)
        Me.tsmiHelpHome.Text = "Help Home"
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(223, 6)
        '
        'tsmiPurchase
        '
        Me.tsmiPurchase.AutoSize = False
        Me.tsmiPurchase.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.tsmiPurchase.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.2!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tsmiPurchase.Image = CType(resources.GetObject("tsmiPurchase.Image"), System.Drawing.Image)
        Me.tsmiPurchase.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsmiPurchase.Name = "tsmiPurchase"
        Me.tsmiPurchase.Padding = New System.Windows.Forms.Padding(5, 0, 5, 0)
        Me.tsmiPurchase.Size = New System.Drawing.Size(120, 29)
        Me.tsmiPurchase.Text = "Purchase Now!"
        Me.tsmiPurchase.ToolTipText = "Purchase a subscription"
        '
        'scMain
        '
        Me.scMain.Dock = System.Windows.Forms.DockStyle.Fill
        Me.scMain.IsSplitterFixed = True
        Me.scMain.Location = New System.Drawing.Point(0, 44)
        Me.scMain.Name = "scMain"
        Me.scMain.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'scMain.Panel1
        '
        Me.scMain.Panel1.BackColor = System.Drawing.SystemColors.Control
        Me.scMain.Panel1.Controls.Add(Me.UltraPanel2)
        Me.scMain.Panel1.Margin = New System.Windows.Forms.Padding(3)
        Me.scMain.Panel1.Padding = New System.Windows.Forms.Padding(20)
        '
        'scMain.Panel2
        '
        Me.scMain.Panel2.BackColor = System.Drawing.SystemColors.ControlLight
        Me.scMain.Panel2.Controls.Add(Me.TableLayoutPanel2)
        Me.scMain.Panel2MinSize = 40
        Me.scMain.Size = New System.Drawing.Size(1292, 479)
        Me.scMain.SplitterDistance = 433
        Me.scMain.SplitterWidth = 1
        Me.scMain.TabIndex = 41
        '
        'TableLayoutPanel2
        '
        Me.TableLayoutPanel2.BackColor = System.Drawing.Color.White
        Me.TableLayoutPanel2.ColumnCount = 2
        Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel2.Controls.Add(Me.btnExport, 1, 0)
        Me.TableLayoutPanel2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel2.Location = New System.Drawing.Point(0, 0)
        Me.TableLayoutPanel2.Name = "TableLayoutPanel2"
        Me.TableLayoutPanel2.RowCount = 1
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel2.Size = New System.Drawing.Size(1292, 45)
        Me.TableLayoutPanel2.TabIndex = 1
        '
        'btnExport
        '
        Me.btnExport.Anchor = System.Windows.Forms.AnchorStyles.Right
        Me.btnExport.Location = New System.Drawing.Point(1079, 8)
        Me.btnExport.Margin = New System.Windows.Forms.Padding(3, 3, 20, 3)
        Me.btnExport.Name = "btnExport"
        Me.btnExport.Size = New System.Drawing.Size(193, 28)
        Me.btnExport.TabIndex = 0
        Me.btnExport.Text = "Process Checked Items"
        Me.btnExport.UseVisualStyleBackColor = True
        '
        'SelbemexSystemsHomeToolStripMenuItem
        '
        Me.SelbemexSystemsHomeToolStripMenuItem.Name = "SelbemexSystemsHomeToolStripMenuItem"
        Me.SelbemexSystemsHomeToolStripMenuItem.Size = New System.Drawing.Size(226, 22)
        Me.SelbemexSystemsHomeToolStripMenuItem.Text = "Selbemex Systems Home"
        '
        'fmPositivePayReview
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(7, 16)
        Me.BackColor = System.Drawing.SystemColors.ControlLightLight
        Me.ClientSize = New System.Drawing.Size(1292, 523)
        Me.Controls.Add(Me.scMain)
        Me.Controls.Add(Me.tsMain)
        Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.2!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "fmPositivePayReview"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Show
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.tlpSummary.ResumeLayout(False)
        Me.UltraPanel2.ClientArea.ResumeLayout(False)
        Me.UltraPanel2.ResumeLayout(False)
        Me.TableLayoutPanel1.ResumeLayout(False)
        CType(Me.ugCheckData, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ContextMenuStrip1.ResumeLayout(False)
        Me.tsMain.ResumeLayout(False)
        Me.tsMain.PerformLayout()
        Me.scMain.Panel1.ResumeLayout(False)
        Me.scMain.Panel2.ResumeLayout(False)
        CType(Me.scMain, System.ComponentModel.ISupportInitialize).EndInit()
        Me.scMain.ResumeLayout(False)
        Me.TableLayoutPanel2.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
End Class
