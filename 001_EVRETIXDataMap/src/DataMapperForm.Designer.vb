<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DataMapperForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim Appearance1 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim Appearance2 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim UltraGridBand1 As Infragistics.Win.UltraWinGrid.UltraGridBand = New Infragistics.Win.UltraWinGrid.UltraGridBand("DataMap", -1)
        Dim UltraGridColumn1 As Infragistics.Win.UltraWinGrid.UltraGridColumn = New Infragistics.Win.UltraWinGrid.UltraGridColumn("Keywords")
        Dim UltraGridColumn2 As Infragistics.Win.UltraWinGrid.UltraGridColumn = New Infragistics.Win.UltraWinGrid.UltraGridColumn("Payee")
        Dim UltraGridColumn3 As Infragistics.Win.UltraWinGrid.UltraGridColumn = New Infragistics.Win.UltraWinGrid.UltraGridColumn("Account")
        Dim UltraGridColumn4 As Infragistics.Win.UltraWinGrid.UltraGridColumn = New Infragistics.Win.UltraWinGrid.UltraGridColumn("TranClass")
        Dim UltraGridColumn5 As Infragistics.Win.UltraWinGrid.UltraGridColumn = New Infragistics.Win.UltraWinGrid.UltraGridColumn("TranType")
        Dim UltraGridColumn6 As Infragistics.Win.UltraWinGrid.UltraGridColumn = New Infragistics.Win.UltraWinGrid.UltraGridColumn("MatchType")
        Dim UltraGridColumn7 As Infragistics.Win.UltraWinGrid.UltraGridColumn = New Infragistics.Win.UltraWinGrid.UltraGridColumn("Order")
        Dim Appearance3 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim Appearance4 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim Appearance5 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim Appearance6 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim Appearance7 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim Appearance8 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim Appearance9 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim Appearance10 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim Appearance11 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim Appearance12 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim Appearance13 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim Appearance14 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim Appearance15 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim Appearance16 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim Appearance17 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim Appearance18 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim Appearance19 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim Appearance20 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim Appearance21 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim Appearance22 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim Appearance23 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim Appearance24 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim Appearance25 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim Appearance67 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim Appearance26 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim Appearance27 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim Appearance28 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim Appearance29 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim Appearance30 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim Appearance31 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim Appearance32 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim Appearance33 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim Appearance34 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim Appearance35 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim Appearance36 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim Appearance37 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim Appearance38 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim Appearance39 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim Appearance40 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim Appearance41 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim Appearance42 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim Appearance43 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim Appearance44 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim Appearance45 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim Appearance46 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim Appearance47 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim Appearance48 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim Appearance49 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim Appearance50 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim Appearance51 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim Appearance52 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim Appearance53 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim Appearance54 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim Appearance55 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim Appearance56 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim Appearance57 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim Appearance58 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim Appearance59 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim Appearance60 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim Appearance61 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(DataMapperForm))
        Me.CancelBtn = New System.Windows.Forms.Button()
        Me.SaveBtn = New System.Windows.Forms.Button()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.HelpPanel = New System.Windows.Forms.Panel()
        Me.FormLbl = New System.Windows.Forms.Label()
        Me.Lbl_FileName = New System.Windows.Forms.Label()
        Me.Lbl_DataMappings = New System.Windows.Forms.Label()
        Me.upDataMappings = New Infragistics.Win.Misc.UltraPanel()
        Me.ugDataMap = New Infragistics.Win.UltraWinGrid.UltraGrid()
        Me.DataMapBindingSource2 = New System.Windows.Forms.BindingSource(Me.components)
        Me.DataMapBindingSource = New System.Windows.Forms.BindingSource(Me.components)
        Me.DataMap = New DataMap.DataMapsDataTable()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.ucbCustomerJob = New Infragistics.Win.UltraWinGrid.UltraCombo()
        Me.ucbClass = New Infragistics.Win.UltraWinGrid.UltraCombo()
        Me.ucbAccount = New Infragistics.Win.UltraWinGrid.UltraCombo()
        Me.ucbPayee = New Infragistics.Win.UltraWinGrid.UltraCombo()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.spMain = New System.Windows.Forms.SplitContainer()
        Me.DataMapBindingSource1 = New System.Windows.Forms.BindingSource(Me.components)
        Me.HelpPanel.SuspendLayout()
        Me.upDataMappings.ClientArea.SuspendLayout()
        Me.upDataMappings.SuspendLayout()
        CType(Me.ugDataMap, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.DataMapBindingSource2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.DataMapBindingSource, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.DataMap, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel1.SuspendLayout()
        CType(Me.ucbCustomerJob, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.ucbClass, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.ucbAccount, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.ucbPayee, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.spMain.Panel1.SuspendLayout()
        Me.spMain.Panel2.SuspendLayout()
        Me.spMain.SuspendLayout()
        CType(Me.DataMapBindingSource1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'CancelBtn
        '
        Me.CancelBtn.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.CancelBtn.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CancelBtn.Location = New System.Drawing.Point(442, 1)
        Me.CancelBtn.Name = "CancelBtn"
        Me.CancelBtn.Size = New System.Drawing.Size(75, 23)
        Me.CancelBtn.TabIndex = 41
        Me.CancelBtn.Text = "Cancel"
        Me.CancelBtn.UseVisualStyleBackColor = True
        '
        'SaveBtn
        '
        Me.SaveBtn.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.SaveBtn.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.SaveBtn.Location = New System.Drawing.Point(275, 1)
        Me.SaveBtn.Name = "SaveBtn"
        Me.SaveBtn.Size = New System.Drawing.Size(75, 23)
        Me.SaveBtn.TabIndex = 40
        Me.SaveBtn.Text = "Save"
        Me.SaveBtn.UseVisualStyleBackColor = True
        '
        'ToolTip1
        '
        Me.ToolTip1.IsBalloon = True
        Me.ToolTip1.ToolTipIcon = System.Windows.Forms.ToolTipIcon.Info
        Me.ToolTip1.ToolTipTitle = "Information"
        '
        'HelpPanel
        '
        Me.HelpPanel.Controls.Add(Me.FormLbl)
        Me.HelpPanel.Dock = System.Windows.Forms.DockStyle.Top
        Me.HelpPanel.Location = New System.Drawing.Point(0, 0)
        Me.HelpPanel.Name = "HelpPanel"
        Me.HelpPanel.Size = New System.Drawing.Size(783, 32)
        Me.HelpPanel.TabIndex = 37
        '
        'FormLbl
        '
        Me.FormLbl.BackColor = System.Drawing.SystemColors.ControlDarkDark
        Me.FormLbl.Dock = System.Windows.Forms.DockStyle.Top
        Me.FormLbl.Font = New System.Drawing.Font("Verdana", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormLbl.ForeColor = System.Drawing.SystemColors.HighlightText
        Me.FormLbl.Location = New System.Drawing.Point(0, 0)
        Me.FormLbl.Name = "FormLbl"
        Me.FormLbl.Padding = New System.Windows.Forms.Padding(10, 0, 0, 0)
        Me.FormLbl.Size = New System.Drawing.Size(783, 32)
        Me.FormLbl.TabIndex = 35
        Me.FormLbl.Text = "Aliases"
        Me.FormLbl.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Lbl_FileName
        '
        Me.Lbl_FileName.BackColor = System.Drawing.SystemColors.ActiveCaption
        Me.Lbl_FileName.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Lbl_FileName.Location = New System.Drawing.Point(90, 5)
        Me.Lbl_FileName.Name = "Lbl_FileName"
        Me.Lbl_FileName.Size = New System.Drawing.Size(175, 13)
        Me.Lbl_FileName.TabIndex = 1
        Me.Lbl_FileName.Text = "Label2"
        '
        'Lbl_DataMappings
        '
        Me.Lbl_DataMappings.BackColor = System.Drawing.SystemColors.ActiveCaption
        Me.Lbl_DataMappings.Dock = System.Windows.Forms.DockStyle.Top
        Me.Lbl_DataMappings.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Lbl_DataMappings.Location = New System.Drawing.Point(0, 0)
        Me.Lbl_DataMappings.Name = "Lbl_DataMappings"
        Me.Lbl_DataMappings.Size = New System.Drawing.Size(753, 23)
        Me.Lbl_DataMappings.TabIndex = 0
        Me.Lbl_DataMappings.Text = "File Name:"
        Me.Lbl_DataMappings.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'upDataMappings
        '
        Me.upDataMappings.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Appearance1.BackColor2 = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Appearance1.BackGradientStyle = Infragistics.Win.GradientStyle.Vertical
        Me.upDataMappings.Appearance = Appearance1
        Me.upDataMappings.BorderStyle = CType(16, Infragistics.Win.UIElementBorderStyle)
        '
        'upDataMappings.ClientArea
        '
        Me.upDataMappings.ClientArea.Controls.Add(Me.ugDataMap)
        Me.upDataMappings.ClientArea.Controls.Add(Me.Panel1)
        Me.upDataMappings.ClientArea.Controls.Add(Me.Label1)
        Me.upDataMappings.ClientArea.Controls.Add(Me.Lbl_FileName)
        Me.upDataMappings.ClientArea.Controls.Add(Me.Lbl_DataMappings)
        Me.upDataMappings.Location = New System.Drawing.Point(13, 15)
        Me.upDataMappings.Name = "upDataMappings"
        Me.upDataMappings.Size = New System.Drawing.Size(757, 398)
        Me.upDataMappings.TabIndex = 45
        '
        'ugDataMap
        '
        Me.ugDataMap.DataSource = Me.DataMapBindingSource2
        Appearance2.BackColor = System.Drawing.SystemColors.Window
        Appearance2.BorderColor = System.Drawing.SystemColors.InactiveCaption
        Me.ugDataMap.DisplayLayout.Appearance = Appearance2
        Me.ugDataMap.DisplayLayout.AddNewBox.Hidden = False
        Me.ugDataMap.DisplayLayout.AddNewBox.Prompt = " "
        Me.ugDataMap.DisplayLayout.AddNewBox.Style = Infragistics.Win.UltraWinGrid.AddNewBoxStyle.Compact
        UltraGridColumn1.Header.VisiblePosition = 0
        UltraGridColumn2.Header.VisiblePosition = 1
        UltraGridColumn3.Header.VisiblePosition = 2
        UltraGridColumn4.Header.VisiblePosition = 3
        UltraGridColumn5.Header.VisiblePosition = 4
        UltraGridColumn6.Header.VisiblePosition = 5
        UltraGridColumn7.Header.VisiblePosition = 6
        UltraGridBand1.Columns.AddRange(New Object() {UltraGridColumn1, UltraGridColumn2, UltraGridColumn3, UltraGridColumn4, UltraGridColumn5, UltraGridColumn6, UltraGridColumn7})
        Me.ugDataMap.DisplayLayout.BandsSerializer.Add(UltraGridBand1)
        Me.ugDataMap.DisplayLayout.BorderStyle = Infragistics.Win.UIElementBorderStyle.Solid
        Me.ugDataMap.DisplayLayout.CaptionVisible = Infragistics.Win.DefaultableBoolean.[False]
        Appearance3.BackColor = System.Drawing.SystemColors.ActiveBorder
        Appearance3.BackColor2 = System.Drawing.SystemColors.ControlDark
        Appearance3.BackGradientStyle = Infragistics.Win.GradientStyle.Vertical
        Appearance3.BorderColor = System.Drawing.SystemColors.Window
        Me.ugDataMap.DisplayLayout.GroupByBox.Appearance = Appearance3
        Appearance4.ForeColor = System.Drawing.SystemColors.GrayText
        Me.ugDataMap.DisplayLayout.GroupByBox.BandLabelAppearance = Appearance4
        Me.ugDataMap.DisplayLayout.GroupByBox.BorderStyle = Infragistics.Win.UIElementBorderStyle.Solid
        Appearance5.BackColor = System.Drawing.SystemColors.ControlLightLight
        Appearance5.BackColor2 = System.Drawing.SystemColors.Control
        Appearance5.BackGradientStyle = Infragistics.Win.GradientStyle.Horizontal
        Appearance5.ForeColor = System.Drawing.SystemColors.GrayText
        Me.ugDataMap.DisplayLayout.GroupByBox.PromptAppearance = Appearance5
        Me.ugDataMap.DisplayLayout.MaxColScrollRegions = 1
        Me.ugDataMap.DisplayLayout.MaxRowScrollRegions = 1
        Appearance6.BackColor = System.Drawing.SystemColors.Window
        Appearance6.ForeColor = System.Drawing.SystemColors.ControlText
        Me.ugDataMap.DisplayLayout.Override.ActiveCellAppearance = Appearance6
        Appearance7.BackColor = System.Drawing.SystemColors.Highlight
        Appearance7.ForeColor = System.Drawing.SystemColors.HighlightText
        Me.ugDataMap.DisplayLayout.Override.ActiveRowAppearance = Appearance7
        Me.ugDataMap.DisplayLayout.Override.BorderStyleCell = Infragistics.Win.UIElementBorderStyle.Dotted
        Me.ugDataMap.DisplayLayout.Override.BorderStyleRow = Infragistics.Win.UIElementBorderStyle.Dotted
        Appearance8.BackColor = System.Drawing.SystemColors.Window
        Me.ugDataMap.DisplayLayout.Override.CardAreaAppearance = Appearance8
        Appearance9.BorderColor = System.Drawing.Color.Silver
        Appearance9.TextTrimming = Infragistics.Win.TextTrimming.EllipsisCharacter
        Me.ugDataMap.DisplayLayout.Override.CellAppearance = Appearance9
        Me.ugDataMap.DisplayLayout.Override.CellClickAction = Infragistics.Win.UltraWinGrid.CellClickAction.EditAndSelectText
        Me.ugDataMap.DisplayLayout.Override.CellPadding = 0
        Appearance10.BackColor = System.Drawing.SystemColors.Control
        Appearance10.BackColor2 = System.Drawing.SystemColors.ControlDark
        Appearance10.BackGradientAlignment = Infragistics.Win.GradientAlignment.Element
        Appearance10.BackGradientStyle = Infragistics.Win.GradientStyle.Horizontal
        Appearance10.BorderColor = System.Drawing.SystemColors.Window
        Me.ugDataMap.DisplayLayout.Override.GroupByRowAppearance = Appearance10
        Appearance11.TextHAlignAsString = "Left"
        Me.ugDataMap.DisplayLayout.Override.HeaderAppearance = Appearance11
        Me.ugDataMap.DisplayLayout.Override.HeaderClickAction = Infragistics.Win.UltraWinGrid.HeaderClickAction.SortMulti
        Me.ugDataMap.DisplayLayout.Override.HeaderStyle = Infragistics.Win.HeaderStyle.WindowsXPCommand
        Appearance12.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Appearance12.BackColor2 = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.ugDataMap.DisplayLayout.Override.RowAlternateAppearance = Appearance12
        Appearance13.BackColor = System.Drawing.SystemColors.Window
        Appearance13.BorderColor = System.Drawing.Color.Silver
        Me.ugDataMap.DisplayLayout.Override.RowAppearance = Appearance13
        Me.ugDataMap.DisplayLayout.Override.RowSelectors = Infragistics.Win.DefaultableBoolean.[False]
        Appearance14.BackColor = System.Drawing.SystemColors.ControlLight
        Me.ugDataMap.DisplayLayout.Override.TemplateAddRowAppearance = Appearance14
        Me.ugDataMap.DisplayLayout.ScrollBounds = Infragistics.Win.UltraWinGrid.ScrollBounds.ScrollToFill
        Me.ugDataMap.DisplayLayout.ScrollStyle = Infragistics.Win.UltraWinGrid.ScrollStyle.Immediate
        Me.ugDataMap.DisplayLayout.ViewStyleBand = Infragistics.Win.UltraWinGrid.ViewStyleBand.OutlookGroupBy
        Me.ugDataMap.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ugDataMap.Location = New System.Drawing.Point(-2, 78)
        Me.ugDataMap.Name = "ugDataMap"
        Me.ugDataMap.Size = New System.Drawing.Size(757, 291)
        Me.ugDataMap.TabIndex = 52
        Me.ugDataMap.Text = "UltraGrid1"
        '
        'DataMapBindingSource2
        '
        Me.DataMapBindingSource2.DataMember = "DataMap"
        Me.DataMapBindingSource2.DataSource = Me.DataMapBindingSource
        '
        'DataMapBindingSource
        '
        Me.DataMapBindingSource.DataSource = Me.DataMap
        Me.DataMapBindingSource.Position = 0
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.ucbCustomerJob)
        Me.Panel1.Controls.Add(Me.ucbClass)
        Me.Panel1.Controls.Add(Me.ucbAccount)
        Me.Panel1.Controls.Add(Me.ucbPayee)
        Me.Panel1.Location = New System.Drawing.Point(305, 164)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(436, 70)
        Me.Panel1.TabIndex = 51
        '
        'ucbCustomerJob
        '
        Me.ucbCustomerJob.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ucbCustomerJob.AutoCompleteMode = Infragistics.Win.AutoCompleteMode.SuggestAppend
        Me.ucbCustomerJob.CheckedListSettings.CheckStateMember = ""
        Appearance15.BackColor = System.Drawing.SystemColors.Window
        Appearance15.BorderColor = System.Drawing.SystemColors.InactiveCaption
        Me.ucbCustomerJob.DisplayLayout.Appearance = Appearance15
        Me.ucbCustomerJob.DisplayLayout.BorderStyle = Infragistics.Win.UIElementBorderStyle.Solid
        Me.ucbCustomerJob.DisplayLayout.CaptionVisible = Infragistics.Win.DefaultableBoolean.[False]
        Appearance16.BackColor = System.Drawing.SystemColors.ActiveBorder
        Appearance16.BackColor2 = System.Drawing.SystemColors.ControlDark
        Appearance16.BackGradientStyle = Infragistics.Win.GradientStyle.Vertical
        Appearance16.BorderColor = System.Drawing.SystemColors.Window
        Me.ucbCustomerJob.DisplayLayout.GroupByBox.Appearance = Appearance16
        Appearance17.ForeColor = System.Drawing.SystemColors.GrayText
        Me.ucbCustomerJob.DisplayLayout.GroupByBox.BandLabelAppearance = Appearance17
        Me.ucbCustomerJob.DisplayLayout.GroupByBox.BorderStyle = Infragistics.Win.UIElementBorderStyle.Solid
        Appearance18.BackColor = System.Drawing.SystemColors.ControlLightLight
        Appearance18.BackColor2 = System.Drawing.SystemColors.Control
        Appearance18.BackGradientStyle = Infragistics.Win.GradientStyle.Horizontal
        Appearance18.ForeColor = System.Drawing.SystemColors.GrayText
        Me.ucbCustomerJob.DisplayLayout.GroupByBox.PromptAppearance = Appearance18
        Me.ucbCustomerJob.DisplayLayout.MaxColScrollRegions = 1
        Me.ucbCustomerJob.DisplayLayout.MaxRowScrollRegions = 1
        Appearance19.BackColor = System.Drawing.SystemColors.Window
        Appearance19.ForeColor = System.Drawing.SystemColors.ControlText
        Me.ucbCustomerJob.DisplayLayout.Override.ActiveCellAppearance = Appearance19
        Appearance20.BackColor = System.Drawing.SystemColors.Highlight
        Appearance20.ForeColor = System.Drawing.SystemColors.HighlightText
        Me.ucbCustomerJob.DisplayLayout.Override.ActiveRowAppearance = Appearance20
        Me.ucbCustomerJob.DisplayLayout.Override.BorderStyleCell = Infragistics.Win.UIElementBorderStyle.Dotted
        Me.ucbCustomerJob.DisplayLayout.Override.BorderStyleRow = Infragistics.Win.UIElementBorderStyle.Dotted
        Appearance21.BackColor = System.Drawing.SystemColors.Window
        Me.ucbCustomerJob.DisplayLayout.Override.CardAreaAppearance = Appearance21
        Appearance22.BorderColor = System.Drawing.Color.Silver
        Appearance22.TextTrimming = Infragistics.Win.TextTrimming.EllipsisCharacter
        Me.ucbCustomerJob.DisplayLayout.Override.CellAppearance = Appearance22
        Me.ucbCustomerJob.DisplayLayout.Override.CellClickAction = Infragistics.Win.UltraWinGrid.CellClickAction.EditAndSelectText
        Me.ucbCustomerJob.DisplayLayout.Override.CellPadding = 0
        Appearance23.BackColor = System.Drawing.SystemColors.Control
        Appearance23.BackColor2 = System.Drawing.SystemColors.ControlDark
        Appearance23.BackGradientAlignment = Infragistics.Win.GradientAlignment.Element
        Appearance23.BackGradientStyle = Infragistics.Win.GradientStyle.Horizontal
        Appearance23.BorderColor = System.Drawing.SystemColors.Window
        Me.ucbCustomerJob.DisplayLayout.Override.GroupByRowAppearance = Appearance23
        Appearance24.TextHAlignAsString = "Left"
        Me.ucbCustomerJob.DisplayLayout.Override.HeaderAppearance = Appearance24
        Me.ucbCustomerJob.DisplayLayout.Override.HeaderClickAction = Infragistics.Win.UltraWinGrid.HeaderClickAction.SortMulti
        Me.ucbCustomerJob.DisplayLayout.Override.HeaderStyle = Infragistics.Win.HeaderStyle.WindowsXPCommand
        Appearance25.BackColor = System.Drawing.SystemColors.Window
        Appearance25.BorderColor = System.Drawing.Color.Silver
        Me.ucbCustomerJob.DisplayLayout.Override.RowAppearance = Appearance25
        Me.ucbCustomerJob.DisplayLayout.Override.RowSelectors = Infragistics.Win.DefaultableBoolean.[False]
        Appearance67.BackColor = System.Drawing.SystemColors.ControlLight
        Me.ucbCustomerJob.DisplayLayout.Override.TemplateAddRowAppearance = Appearance67
        Me.ucbCustomerJob.DisplayLayout.ScrollBounds = Infragistics.Win.UltraWinGrid.ScrollBounds.ScrollToFill
        Me.ucbCustomerJob.DisplayLayout.ScrollStyle = Infragistics.Win.UltraWinGrid.ScrollStyle.Immediate
        Me.ucbCustomerJob.DisplayLayout.ViewStyleBand = Infragistics.Win.UltraWinGrid.ViewStyleBand.OutlookGroupBy
        Me.ucbCustomerJob.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ucbCustomerJob.LimitToList = True
        Me.ucbCustomerJob.Location = New System.Drawing.Point(66, 144)
        Me.ucbCustomerJob.Name = "ucbCustomerJob"
        Me.ucbCustomerJob.Size = New System.Drawing.Size(304, 22)
        Me.ucbCustomerJob.TabIndex = 39
        '
        'ucbClass
        '
        Me.ucbClass.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ucbClass.AutoCompleteMode = Infragistics.Win.AutoCompleteMode.SuggestAppend
        Me.ucbClass.CheckedListSettings.CheckStateMember = ""
        Appearance26.BackColor = System.Drawing.SystemColors.Window
        Appearance26.BorderColor = System.Drawing.SystemColors.InactiveCaption
        Me.ucbClass.DisplayLayout.Appearance = Appearance26
        Me.ucbClass.DisplayLayout.BorderStyle = Infragistics.Win.UIElementBorderStyle.Solid
        Me.ucbClass.DisplayLayout.CaptionVisible = Infragistics.Win.DefaultableBoolean.[False]
        Appearance27.BackColor = System.Drawing.SystemColors.ActiveBorder
        Appearance27.BackColor2 = System.Drawing.SystemColors.ControlDark
        Appearance27.BackGradientStyle = Infragistics.Win.GradientStyle.Vertical
        Appearance27.BorderColor = System.Drawing.SystemColors.Window
        Me.ucbClass.DisplayLayout.GroupByBox.Appearance = Appearance27
        Appearance28.ForeColor = System.Drawing.SystemColors.GrayText
        Me.ucbClass.DisplayLayout.GroupByBox.BandLabelAppearance = Appearance28
        Me.ucbClass.DisplayLayout.GroupByBox.BorderStyle = Infragistics.Win.UIElementBorderStyle.Solid
        Appearance29.BackColor = System.Drawing.SystemColors.ControlLightLight
        Appearance29.BackColor2 = System.Drawing.SystemColors.Control
        Appearance29.BackGradientStyle = Infragistics.Win.GradientStyle.Horizontal
        Appearance29.ForeColor = System.Drawing.SystemColors.GrayText
        Me.ucbClass.DisplayLayout.GroupByBox.PromptAppearance = Appearance29
        Me.ucbClass.DisplayLayout.MaxColScrollRegions = 1
        Me.ucbClass.DisplayLayout.MaxRowScrollRegions = 1
        Appearance30.BackColor = System.Drawing.SystemColors.Window
        Appearance30.ForeColor = System.Drawing.SystemColors.ControlText
        Me.ucbClass.DisplayLayout.Override.ActiveCellAppearance = Appearance30
        Appearance31.BackColor = System.Drawing.SystemColors.Highlight
        Appearance31.ForeColor = System.Drawing.SystemColors.HighlightText
        Me.ucbClass.DisplayLayout.Override.ActiveRowAppearance = Appearance31
        Me.ucbClass.DisplayLayout.Override.BorderStyleCell = Infragistics.Win.UIElementBorderStyle.Dotted
        Me.ucbClass.DisplayLayout.Override.BorderStyleRow = Infragistics.Win.UIElementBorderStyle.Dotted
        Appearance32.BackColor = System.Drawing.SystemColors.Window
        Me.ucbClass.DisplayLayout.Override.CardAreaAppearance = Appearance32
        Appearance33.BorderColor = System.Drawing.Color.Silver
        Appearance33.TextTrimming = Infragistics.Win.TextTrimming.EllipsisCharacter
        Me.ucbClass.DisplayLayout.Override.CellAppearance = Appearance33
        Me.ucbClass.DisplayLayout.Override.CellClickAction = Infragistics.Win.UltraWinGrid.CellClickAction.EditAndSelectText
        Me.ucbClass.DisplayLayout.Override.CellPadding = 0
        Appearance34.BackColor = System.Drawing.SystemColors.Control
        Appearance34.BackColor2 = System.Drawing.SystemColors.ControlDark
        Appearance34.BackGradientAlignment = Infragistics.Win.GradientAlignment.Element
        Appearance34.BackGradientStyle = Infragistics.Win.GradientStyle.Horizontal
        Appearance34.BorderColor = System.Drawing.SystemColors.Window
        Me.ucbClass.DisplayLayout.Override.GroupByRowAppearance = Appearance34
        Appearance35.TextHAlignAsString = "Left"
        Me.ucbClass.DisplayLayout.Override.HeaderAppearance = Appearance35
        Me.ucbClass.DisplayLayout.Override.HeaderClickAction = Infragistics.Win.UltraWinGrid.HeaderClickAction.SortMulti
        Me.ucbClass.DisplayLayout.Override.HeaderStyle = Infragistics.Win.HeaderStyle.WindowsXPCommand
        Appearance36.BackColor = System.Drawing.SystemColors.Window
        Appearance36.BorderColor = System.Drawing.Color.Silver
        Me.ucbClass.DisplayLayout.Override.RowAppearance = Appearance36
        Me.ucbClass.DisplayLayout.Override.RowSelectors = Infragistics.Win.DefaultableBoolean.[False]
        Appearance37.BackColor = System.Drawing.SystemColors.ControlLight
        Me.ucbClass.DisplayLayout.Override.TemplateAddRowAppearance = Appearance37
        Me.ucbClass.DisplayLayout.ScrollBounds = Infragistics.Win.UltraWinGrid.ScrollBounds.ScrollToFill
        Me.ucbClass.DisplayLayout.ScrollStyle = Infragistics.Win.UltraWinGrid.ScrollStyle.Immediate
        Me.ucbClass.DisplayLayout.ViewStyleBand = Infragistics.Win.UltraWinGrid.ViewStyleBand.OutlookGroupBy
        Me.ucbClass.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ucbClass.LimitToList = True
        Me.ucbClass.Location = New System.Drawing.Point(66, 111)
        Me.ucbClass.Name = "ucbClass"
        Me.ucbClass.Size = New System.Drawing.Size(304, 22)
        Me.ucbClass.TabIndex = 38
        '
        'ucbAccount
        '
        Me.ucbAccount.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ucbAccount.AutoCompleteMode = Infragistics.Win.AutoCompleteMode.SuggestAppend
        Me.ucbAccount.CheckedListSettings.CheckStateMember = ""
        Appearance38.BackColor = System.Drawing.SystemColors.Window
        Appearance38.BorderColor = System.Drawing.SystemColors.InactiveCaption
        Me.ucbAccount.DisplayLayout.Appearance = Appearance38
        Me.ucbAccount.DisplayLayout.BorderStyle = Infragistics.Win.UIElementBorderStyle.Solid
        Me.ucbAccount.DisplayLayout.CaptionVisible = Infragistics.Win.DefaultableBoolean.[False]
        Appearance39.BackColor = System.Drawing.SystemColors.ActiveBorder
        Appearance39.BackColor2 = System.Drawing.SystemColors.ControlDark
        Appearance39.BackGradientStyle = Infragistics.Win.GradientStyle.Vertical
        Appearance39.BorderColor = System.Drawing.SystemColors.Window
        Me.ucbAccount.DisplayLayout.GroupByBox.Appearance = Appearance39
        Appearance40.ForeColor = System.Drawing.SystemColors.GrayText
        Me.ucbAccount.DisplayLayout.GroupByBox.BandLabelAppearance = Appearance40
        Me.ucbAccount.DisplayLayout.GroupByBox.BorderStyle = Infragistics.Win.UIElementBorderStyle.Solid
        Appearance41.BackColor = System.Drawing.SystemColors.ControlLightLight
        Appearance41.BackColor2 = System.Drawing.SystemColors.Control
        Appearance41.BackGradientStyle = Infragistics.Win.GradientStyle.Horizontal
        Appearance41.ForeColor = System.Drawing.SystemColors.GrayText
        Me.ucbAccount.DisplayLayout.GroupByBox.PromptAppearance = Appearance41
        Me.ucbAccount.DisplayLayout.MaxColScrollRegions = 1
        Me.ucbAccount.DisplayLayout.MaxRowScrollRegions = 1
        Appearance42.BackColor = System.Drawing.SystemColors.Window
        Appearance42.ForeColor = System.Drawing.SystemColors.ControlText
        Me.ucbAccount.DisplayLayout.Override.ActiveCellAppearance = Appearance42
        Appearance43.BackColor = System.Drawing.SystemColors.Highlight
        Appearance43.ForeColor = System.Drawing.SystemColors.HighlightText
        Me.ucbAccount.DisplayLayout.Override.ActiveRowAppearance = Appearance43
        Me.ucbAccount.DisplayLayout.Override.BorderStyleCell = Infragistics.Win.UIElementBorderStyle.Dotted
        Me.ucbAccount.DisplayLayout.Override.BorderStyleRow = Infragistics.Win.UIElementBorderStyle.Dotted
        Appearance44.BackColor = System.Drawing.SystemColors.Window
        Me.ucbAccount.DisplayLayout.Override.CardAreaAppearance = Appearance44
        Appearance45.BorderColor = System.Drawing.Color.Silver
        Appearance45.TextTrimming = Infragistics.Win.TextTrimming.EllipsisCharacter
        Me.ucbAccount.DisplayLayout.Override.CellAppearance = Appearance45
        Me.ucbAccount.DisplayLayout.Override.CellClickAction = Infragistics.Win.UltraWinGrid.CellClickAction.EditAndSelectText
        Me.ucbAccount.DisplayLayout.Override.CellPadding = 0
        Appearance46.BackColor = System.Drawing.SystemColors.Control
        Appearance46.BackColor2 = System.Drawing.SystemColors.ControlDark
        Appearance46.BackGradientAlignment = Infragistics.Win.GradientAlignment.Element
        Appearance46.BackGradientStyle = Infragistics.Win.GradientStyle.Horizontal
        Appearance46.BorderColor = System.Drawing.SystemColors.Window
        Me.ucbAccount.DisplayLayout.Override.GroupByRowAppearance = Appearance46
        Appearance47.TextHAlignAsString = "Left"
        Me.ucbAccount.DisplayLayout.Override.HeaderAppearance = Appearance47
        Me.ucbAccount.DisplayLayout.Override.HeaderClickAction = Infragistics.Win.UltraWinGrid.HeaderClickAction.SortMulti
        Me.ucbAccount.DisplayLayout.Override.HeaderStyle = Infragistics.Win.HeaderStyle.WindowsXPCommand
        Appearance48.BackColor = System.Drawing.SystemColors.Window
        Appearance48.BorderColor = System.Drawing.Color.Silver
        Me.ucbAccount.DisplayLayout.Override.RowAppearance = Appearance48
        Me.ucbAccount.DisplayLayout.Override.RowSelectors = Infragistics.Win.DefaultableBoolean.[False]
        Appearance49.BackColor = System.Drawing.SystemColors.ControlLight
        Me.ucbAccount.DisplayLayout.Override.TemplateAddRowAppearance = Appearance49
        Me.ucbAccount.DisplayLayout.ScrollBounds = Infragistics.Win.UltraWinGrid.ScrollBounds.ScrollToFill
        Me.ucbAccount.DisplayLayout.ScrollStyle = Infragistics.Win.UltraWinGrid.ScrollStyle.Immediate
        Me.ucbAccount.DisplayLayout.ViewStyleBand = Infragistics.Win.UltraWinGrid.ViewStyleBand.OutlookGroupBy
        Me.ucbAccount.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ucbAccount.LimitToList = True
        Me.ucbAccount.Location = New System.Drawing.Point(66, 74)
        Me.ucbAccount.Name = "ucbAccount"
        Me.ucbAccount.Size = New System.Drawing.Size(304, 22)
        Me.ucbAccount.TabIndex = 37
        '
        'ucbPayee
        '
        Me.ucbPayee.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ucbPayee.AutoCompleteMode = Infragistics.Win.AutoCompleteMode.SuggestAppend
        Me.ucbPayee.CheckedListSettings.CheckStateMember = ""
        Appearance50.BackColor = System.Drawing.SystemColors.Window
        Appearance50.BorderColor = System.Drawing.SystemColors.InactiveCaption
        Me.ucbPayee.DisplayLayout.Appearance = Appearance50
        Me.ucbPayee.DisplayLayout.BorderStyle = Infragistics.Win.UIElementBorderStyle.Solid
        Me.ucbPayee.DisplayLayout.CaptionVisible = Infragistics.Win.DefaultableBoolean.[False]
        Appearance51.BackColor = System.Drawing.SystemColors.ActiveBorder
        Appearance51.BackColor2 = System.Drawing.SystemColors.ControlDark
        Appearance51.BackGradientStyle = Infragistics.Win.GradientStyle.Vertical
        Appearance51.BorderColor = System.Drawing.SystemColors.Window
        Me.ucbPayee.DisplayLayout.GroupByBox.Appearance = Appearance51
        Appearance52.ForeColor = System.Drawing.SystemColors.GrayText
        Me.ucbPayee.DisplayLayout.GroupByBox.BandLabelAppearance = Appearance52
        Me.ucbPayee.DisplayLayout.GroupByBox.BorderStyle = Infragistics.Win.UIElementBorderStyle.Solid
        Appearance53.BackColor = System.Drawing.SystemColors.ControlLightLight
        Appearance53.BackColor2 = System.Drawing.SystemColors.Control
        Appearance53.BackGradientStyle = Infragistics.Win.GradientStyle.Horizontal
        Appearance53.ForeColor = System.Drawing.SystemColors.GrayText
        Me.ucbPayee.DisplayLayout.GroupByBox.PromptAppearance = Appearance53
        Me.ucbPayee.DisplayLayout.MaxColScrollRegions = 1
        Me.ucbPayee.DisplayLayout.MaxRowScrollRegions = 1
        Appearance54.BackColor = System.Drawing.SystemColors.Window
        Appearance54.ForeColor = System.Drawing.SystemColors.ControlText
        Me.ucbPayee.DisplayLayout.Override.ActiveCellAppearance = Appearance54
        Appearance55.BackColor = System.Drawing.SystemColors.Highlight
        Appearance55.ForeColor = System.Drawing.SystemColors.HighlightText
        Me.ucbPayee.DisplayLayout.Override.ActiveRowAppearance = Appearance55
        Me.ucbPayee.DisplayLayout.Override.BorderStyleCell = Infragistics.Win.UIElementBorderStyle.Dotted
        Me.ucbPayee.DisplayLayout.Override.BorderStyleRow = Infragistics.Win.UIElementBorderStyle.Dotted
        Appearance56.BackColor = System.Drawing.SystemColors.Window
        Me.ucbPayee.DisplayLayout.Override.CardAreaAppearance = Appearance56
        Appearance57.BorderColor = System.Drawing.Color.Silver
        Appearance57.TextTrimming = Infragistics.Win.TextTrimming.EllipsisCharacter
        Me.ucbPayee.DisplayLayout.Override.CellAppearance = Appearance57
        Me.ucbPayee.DisplayLayout.Override.CellClickAction = Infragistics.Win.UltraWinGrid.CellClickAction.EditAndSelectText
        Me.ucbPayee.DisplayLayout.Override.CellPadding = 0
        Appearance58.BackColor = System.Drawing.SystemColors.Control
        Appearance58.BackColor2 = System.Drawing.SystemColors.ControlDark
        Appearance58.BackGradientAlignment = Infragistics.Win.GradientAlignment.Element
        Appearance58.BackGradientStyle = Infragistics.Win.GradientStyle.Horizontal
        Appearance58.BorderColor = System.Drawing.SystemColors.Window
        Me.ucbPayee.DisplayLayout.Override.GroupByRowAppearance = Appearance58
        Appearance59.TextHAlignAsString = "Left"
        Me.ucbPayee.DisplayLayout.Override.HeaderAppearance = Appearance59
        Me.ucbPayee.DisplayLayout.Override.HeaderClickAction = Infragistics.Win.UltraWinGrid.HeaderClickAction.SortMulti
        Me.ucbPayee.DisplayLayout.Override.HeaderStyle = Infragistics.Win.HeaderStyle.WindowsXPCommand
        Appearance60.BackColor = System.Drawing.SystemColors.Window
        Appearance60.BorderColor = System.Drawing.Color.Silver
        Me.ucbPayee.DisplayLayout.Override.RowAppearance = Appearance60
        Me.ucbPayee.DisplayLayout.Override.RowSelectors = Infragistics.Win.DefaultableBoolean.[False]
        Appearance61.BackColor = System.Drawing.SystemColors.ControlLight
        Me.ucbPayee.DisplayLayout.Override.TemplateAddRowAppearance = Appearance61
        Me.ucbPayee.DisplayLayout.ScrollBounds = Infragistics.Win.UltraWinGrid.ScrollBounds.ScrollToFill
        Me.ucbPayee.DisplayLayout.ScrollStyle = Infragistics.Win.UltraWinGrid.ScrollStyle.Immediate
        Me.ucbPayee.DisplayLayout.ViewStyleBand = Infragistics.Win.UltraWinGrid.ViewStyleBand.OutlookGroupBy
        Me.ucbPayee.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ucbPayee.LimitToList = True
        Me.ucbPayee.Location = New System.Drawing.Point(66, 42)
        Me.ucbPayee.Name = "ucbPayee"
        Me.ucbPayee.Size = New System.Drawing.Size(304, 22)
        Me.ucbPayee.TabIndex = 36
        '
        'Label1
        '
        Me.Label1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label1.Location = New System.Drawing.Point(-2, 23)
        Me.Label1.Name = "Label1"
        Me.Label1.Padding = New System.Windows.Forms.Padding(10)
        Me.Label1.Size = New System.Drawing.Size(711, 66)
        Me.Label1.TabIndex = 49
        Me.Label1.Text = resources.GetString("Label1.Text")
        '
        'spMain
        '
        Me.spMain.Dock = System.Windows.Forms.DockStyle.Fill
        Me.spMain.FixedPanel = System.Windows.Forms.FixedPanel.Panel2
        Me.spMain.Location = New System.Drawing.Point(0, 32)
        Me.spMain.Name = "spMain"
        Me.spMain.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'spMain.Panel1
        '
        Me.spMain.Panel1.BackColor = System.Drawing.SystemColors.ControlLightLight
        Me.spMain.Panel1.Controls.Add(Me.upDataMappings)
        '
        'spMain.Panel2
        '
        Me.spMain.Panel2.Controls.Add(Me.CancelBtn)
        Me.spMain.Panel2.Controls.Add(Me.SaveBtn)
        Me.spMain.Size = New System.Drawing.Size(783, 447)
        Me.spMain.SplitterDistance = 421
        Me.spMain.SplitterWidth = 1
        Me.spMain.TabIndex = 46
        '
        'DataMapBindingSource1
        '
        Me.DataMapBindingSource1.DataSource = Me.DataMap
        Me.DataMapBindingSource1.Position = 0
        '
        'DataMapperForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(783, 479)
        Me.Controls.Add(Me.spMain)
        Me.Controls.Add(Me.HelpPanel)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "DataMapperForm"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Show
        Me.Text = "Data Mappings"
        Me.HelpPanel.ResumeLayout(False)
        Me.upDataMappings.ClientArea.ResumeLayout(False)
        Me.upDataMappings.ResumeLayout(False)
        CType(Me.ugDataMap, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.DataMapBindingSource2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.DataMapBindingSource, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.DataMap, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        CType(Me.ucbCustomerJob, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ucbClass, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ucbAccount, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ucbPayee, System.ComponentModel.ISupportInitialize).EndInit()
        Me.spMain.Panel1.ResumeLayout(False)
        Me.spMain.Panel2.ResumeLayout(False)
        Me.spMain.ResumeLayout(False)
        CType(Me.DataMapBindingSource1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents CancelBtn As System.Windows.Forms.Button
    Friend WithEvents SaveBtn As System.Windows.Forms.Button
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents HelpPanel As System.Windows.Forms.Panel
    Friend WithEvents FormLbl As System.Windows.Forms.Label
    Friend WithEvents Lbl_DataMappings As System.Windows.Forms.Label
    Friend WithEvents Lbl_FileName As System.Windows.Forms.Label
    Friend WithEvents upDataMappings As Infragistics.Win.Misc.UltraPanel
    Friend WithEvents spMain As System.Windows.Forms.SplitContainer
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents DataMapBindingSource As System.Windows.Forms.BindingSource
    Friend WithEvents DataMap As DataMap.DataMapsDataTable
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents ucbCustomerJob As Infragistics.Win.UltraWinGrid.UltraCombo
    Friend WithEvents ucbClass As Infragistics.Win.UltraWinGrid.UltraCombo
    Friend WithEvents ucbAccount As Infragistics.Win.UltraWinGrid.UltraCombo
    Friend WithEvents ucbPayee As Infragistics.Win.UltraWinGrid.UltraCombo
    Friend WithEvents ugDataMap As Infragistics.Win.UltraWinGrid.UltraGrid
    Friend WithEvents DataMapBindingSource2 As System.Windows.Forms.BindingSource
    Friend WithEvents DataMapBindingSource1 As System.Windows.Forms.BindingSource
End Class
