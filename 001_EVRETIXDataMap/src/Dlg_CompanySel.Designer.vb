<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Dlg_CompanySel
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim Appearance1 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim Appearance2 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim Appearance3 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim UltraGridBand1 As Infragistics.Win.UltraWinGrid.UltraGridBand = New Infragistics.Win.UltraWinGrid.UltraGridBand("", -1)
        Dim UltraGridColumn1 As Infragistics.Win.UltraWinGrid.UltraGridColumn = New Infragistics.Win.UltraWinGrid.UltraGridColumn("ID", 0)
        Dim UltraGridColumn2 As Infragistics.Win.UltraWinGrid.UltraGridColumn = New Infragistics.Win.UltraWinGrid.UltraGridColumn("DisplayName", 1)
        Dim UltraGridColumn3 As Infragistics.Win.UltraWinGrid.UltraGridColumn = New Infragistics.Win.UltraWinGrid.UltraGridColumn("SubLevel", 2)
        Dim UltraGridColumn4 As Infragistics.Win.UltraWinGrid.UltraGridColumn = New Infragistics.Win.UltraWinGrid.UltraGridColumn("SortOrder", 3)
        Dim UltraGridColumn5 As Infragistics.Win.UltraWinGrid.UltraGridColumn = New Infragistics.Win.UltraWinGrid.UltraGridColumn("FullName", 4)
        Dim UltraGridColumn6 As Infragistics.Win.UltraWinGrid.UltraGridColumn = New Infragistics.Win.UltraWinGrid.UltraGridColumn("Name", 5)
        Dim UltraGridColumn7 As Infragistics.Win.UltraWinGrid.UltraGridColumn = New Infragistics.Win.UltraWinGrid.UltraGridColumn("AcctType", 6)
        Dim UltraGridColumn8 As Infragistics.Win.UltraWinGrid.UltraGridColumn = New Infragistics.Win.UltraWinGrid.UltraGridColumn("AccountNumber", 7)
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
        Me.OK_Button = New System.Windows.Forms.Button()
        Me.Cancel_Button = New System.Windows.Forms.Button()
        Me.upAlias = New Infragistics.Win.Misc.UltraPanel()
        Me.ucAliasFile = New Infragistics.Win.UltraWinGrid.UltraCombo()
        Me.lblAliasPnl = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.spMain = New System.Windows.Forms.SplitContainer()
        Me.FormLbl = New System.Windows.Forms.Label()
        Me.upAlias.ClientArea.SuspendLayout()
        Me.upAlias.SuspendLayout()
        CType(Me.ucAliasFile, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.spMain.Panel1.SuspendLayout()
        Me.spMain.Panel2.SuspendLayout()
        Me.spMain.SuspendLayout()
        Me.SuspendLayout()
        '
        'OK_Button
        '
        Me.OK_Button.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.OK_Button.Location = New System.Drawing.Point(154, 1)
        Me.OK_Button.Name = "OK_Button"
        Me.OK_Button.Size = New System.Drawing.Size(67, 23)
        Me.OK_Button.TabIndex = 0
        Me.OK_Button.Text = "OK"
        '
        'Cancel_Button
        '
        Me.Cancel_Button.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.Cancel_Button.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Cancel_Button.Location = New System.Drawing.Point(311, 1)
        Me.Cancel_Button.Name = "Cancel_Button"
        Me.Cancel_Button.Size = New System.Drawing.Size(67, 23)
        Me.Cancel_Button.TabIndex = 1
        Me.Cancel_Button.Text = "Cancel"
        '
        'upAlias
        '
        Me.upAlias.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Appearance1.BackColor = System.Drawing.SystemColors.ControlLightLight
        Appearance1.BackColor2 = System.Drawing.SystemColors.ControlLight
        Appearance1.BackGradientStyle = Infragistics.Win.GradientStyle.Vertical
        Me.upAlias.Appearance = Appearance1
        Me.upAlias.BorderStyle = CType(16, Infragistics.Win.UIElementBorderStyle)
        '
        'upAlias.ClientArea
        '
        Me.upAlias.ClientArea.Controls.Add(Me.ucAliasFile)
        Me.upAlias.ClientArea.Controls.Add(Me.lblAliasPnl)
        Me.upAlias.ClientArea.Controls.Add(Me.Label5)
        Me.upAlias.ForeColor = System.Drawing.SystemColors.ControlText
        Me.upAlias.Location = New System.Drawing.Point(12, 42)
        Me.upAlias.Name = "upAlias"
        Me.upAlias.Size = New System.Drawing.Size(506, 75)
        Me.upAlias.TabIndex = 20
        Me.upAlias.TabStop = False
        '
        'ucAliasFile
        '
        Appearance2.BackColor = System.Drawing.SystemColors.Info
        Me.ucAliasFile.Appearance = Appearance2
        Me.ucAliasFile.AutoCompleteMode = Infragistics.Win.AutoCompleteMode.SuggestAppend
        Me.ucAliasFile.CausesValidation = False
        Me.ucAliasFile.CheckedListSettings.CheckStateMember = ""
        Appearance3.BackColor = System.Drawing.SystemColors.Window
        Appearance3.BorderColor = System.Drawing.SystemColors.InactiveCaption
        Me.ucAliasFile.DisplayLayout.Appearance = Appearance3
        UltraGridBand1.ColHeadersVisible = False
        UltraGridColumn1.Header.VisiblePosition = 0
        UltraGridColumn1.Hidden = True
        UltraGridColumn2.Header.Enabled = False
        UltraGridColumn2.Header.VisiblePosition = 2
        UltraGridColumn2.Width = 150
        UltraGridColumn3.Header.VisiblePosition = 3
        UltraGridColumn3.Hidden = True
        UltraGridColumn4.Header.VisiblePosition = 4
        UltraGridColumn4.Hidden = True
        UltraGridColumn5.Header.VisiblePosition = 5
        UltraGridColumn5.Hidden = True
        UltraGridColumn6.Header.VisiblePosition = 6
        UltraGridColumn6.Hidden = True
        UltraGridColumn7.Header.VisiblePosition = 7
        UltraGridColumn7.Hidden = True
        UltraGridColumn8.AutoCompleteMode = Infragistics.Win.AutoCompleteMode.SuggestAppend
        UltraGridColumn8.AutoSizeMode = Infragistics.Win.UltraWinGrid.ColumnAutoSizeMode.VisibleRows
        UltraGridColumn8.Header.Enabled = False
        UltraGridColumn8.Header.VisiblePosition = 1
        UltraGridColumn8.MinWidth = 2
        UltraGridColumn8.Width = 60
        UltraGridBand1.Columns.AddRange(New Object() {UltraGridColumn1, UltraGridColumn2, UltraGridColumn3, UltraGridColumn4, UltraGridColumn5, UltraGridColumn6, UltraGridColumn7, UltraGridColumn8})
        Me.ucAliasFile.DisplayLayout.BandsSerializer.Add(UltraGridBand1)
        Me.ucAliasFile.DisplayLayout.BorderStyle = Infragistics.Win.UIElementBorderStyle.Solid
        Me.ucAliasFile.DisplayLayout.CaptionVisible = Infragistics.Win.DefaultableBoolean.[False]
        Appearance4.BackColor = System.Drawing.SystemColors.ActiveBorder
        Appearance4.BackColor2 = System.Drawing.SystemColors.ControlDark
        Appearance4.BackGradientStyle = Infragistics.Win.GradientStyle.Vertical
        Appearance4.BorderColor = System.Drawing.SystemColors.Window
        Me.ucAliasFile.DisplayLayout.GroupByBox.Appearance = Appearance4
        Appearance5.ForeColor = System.Drawing.SystemColors.GrayText
        Me.ucAliasFile.DisplayLayout.GroupByBox.BandLabelAppearance = Appearance5
        Me.ucAliasFile.DisplayLayout.GroupByBox.BorderStyle = Infragistics.Win.UIElementBorderStyle.Solid
        Appearance6.BackColor = System.Drawing.SystemColors.ControlLightLight
        Appearance6.BackColor2 = System.Drawing.SystemColors.Control
        Appearance6.BackGradientStyle = Infragistics.Win.GradientStyle.Horizontal
        Appearance6.ForeColor = System.Drawing.SystemColors.GrayText
        Me.ucAliasFile.DisplayLayout.GroupByBox.PromptAppearance = Appearance6
        Me.ucAliasFile.DisplayLayout.MaxColScrollRegions = 1
        Me.ucAliasFile.DisplayLayout.MaxRowScrollRegions = 1
        Appearance7.BackColor = System.Drawing.SystemColors.Window
        Appearance7.ForeColor = System.Drawing.SystemColors.ControlText
        Me.ucAliasFile.DisplayLayout.Override.ActiveCellAppearance = Appearance7
        Appearance8.BackColor = System.Drawing.SystemColors.Highlight
        Appearance8.ForeColor = System.Drawing.SystemColors.HighlightText
        Me.ucAliasFile.DisplayLayout.Override.ActiveRowAppearance = Appearance8
        Me.ucAliasFile.DisplayLayout.Override.BorderStyleCell = Infragistics.Win.UIElementBorderStyle.Dotted
        Me.ucAliasFile.DisplayLayout.Override.BorderStyleRow = Infragistics.Win.UIElementBorderStyle.Dotted
        Appearance9.BackColor = System.Drawing.SystemColors.Window
        Me.ucAliasFile.DisplayLayout.Override.CardAreaAppearance = Appearance9
        Appearance10.BorderColor = System.Drawing.Color.Silver
        Appearance10.TextTrimming = Infragistics.Win.TextTrimming.EllipsisCharacter
        Me.ucAliasFile.DisplayLayout.Override.CellAppearance = Appearance10
        Me.ucAliasFile.DisplayLayout.Override.CellClickAction = Infragistics.Win.UltraWinGrid.CellClickAction.EditAndSelectText
        Me.ucAliasFile.DisplayLayout.Override.CellPadding = 0
        Appearance11.BackColor = System.Drawing.SystemColors.Control
        Appearance11.BackColor2 = System.Drawing.SystemColors.ControlDark
        Appearance11.BackGradientAlignment = Infragistics.Win.GradientAlignment.Element
        Appearance11.BackGradientStyle = Infragistics.Win.GradientStyle.Horizontal
        Appearance11.BorderColor = System.Drawing.SystemColors.Window
        Me.ucAliasFile.DisplayLayout.Override.GroupByRowAppearance = Appearance11
        Appearance12.TextHAlignAsString = "Left"
        Me.ucAliasFile.DisplayLayout.Override.HeaderAppearance = Appearance12
        Me.ucAliasFile.DisplayLayout.Override.HeaderClickAction = Infragistics.Win.UltraWinGrid.HeaderClickAction.SortMulti
        Me.ucAliasFile.DisplayLayout.Override.HeaderStyle = Infragistics.Win.HeaderStyle.WindowsXPCommand
        Appearance13.BackColor = System.Drawing.SystemColors.Window
        Appearance13.BorderColor = System.Drawing.Color.Silver
        Me.ucAliasFile.DisplayLayout.Override.RowAppearance = Appearance13
        Me.ucAliasFile.DisplayLayout.Override.RowSelectors = Infragistics.Win.DefaultableBoolean.[False]
        Appearance14.BackColor = System.Drawing.SystemColors.ControlLight
        Me.ucAliasFile.DisplayLayout.Override.TemplateAddRowAppearance = Appearance14
        Me.ucAliasFile.DisplayLayout.RowConnectorStyle = Infragistics.Win.UltraWinGrid.RowConnectorStyle.None
        Me.ucAliasFile.DisplayLayout.ScrollBounds = Infragistics.Win.UltraWinGrid.ScrollBounds.ScrollToFill
        Me.ucAliasFile.DisplayLayout.ScrollStyle = Infragistics.Win.UltraWinGrid.ScrollStyle.Immediate
        Me.ucAliasFile.DisplayLayout.ViewStyleBand = Infragistics.Win.UltraWinGrid.ViewStyleBand.OutlookGroupBy
        Me.ucAliasFile.DropDownSearchMethod = Infragistics.Win.UltraWinGrid.DropDownSearchMethod.Binary
        Me.ucAliasFile.DropDownWidth = 250
        Me.ucAliasFile.LimitToList = True
        Me.ucAliasFile.Location = New System.Drawing.Point(205, 34)
        Me.ucAliasFile.Name = "ucAliasFile"
        Me.ucAliasFile.Size = New System.Drawing.Size(278, 22)
        Me.ucAliasFile.TabIndex = 2
        '
        'lblAliasPnl
        '
        Me.lblAliasPnl.BackColor = System.Drawing.SystemColors.ActiveCaption
        Me.lblAliasPnl.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblAliasPnl.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblAliasPnl.Location = New System.Drawing.Point(0, 0)
        Me.lblAliasPnl.Margin = New System.Windows.Forms.Padding(0)
        Me.lblAliasPnl.Name = "lblAliasPnl"
        Me.lblAliasPnl.Padding = New System.Windows.Forms.Padding(5, 0, 0, 0)
        Me.lblAliasPnl.Size = New System.Drawing.Size(502, 23)
        Me.lblAliasPnl.TabIndex = 3
        Me.lblAliasPnl.Text = "Company File"
        Me.lblAliasPnl.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label5
        '
        Me.Label5.BackColor = System.Drawing.Color.Transparent
        Me.Label5.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.Location = New System.Drawing.Point(1, 37)
        Me.Label5.Name = "Label5"
        Me.Label5.Padding = New System.Windows.Forms.Padding(10, 0, 0, 0)
        Me.Label5.Size = New System.Drawing.Size(234, 16)
        Me.Label5.TabIndex = 1
        Me.Label5.Text = "Please select company file settings"
        '
        'spMain
        '
        Me.spMain.Dock = System.Windows.Forms.DockStyle.Fill
        Me.spMain.IsSplitterFixed = True
        Me.spMain.Location = New System.Drawing.Point(0, 0)
        Me.spMain.Name = "spMain"
        Me.spMain.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'spMain.Panel1
        '
        Me.spMain.Panel1.BackColor = System.Drawing.Color.White
        Me.spMain.Panel1.Controls.Add(Me.FormLbl)
        Me.spMain.Panel1.Controls.Add(Me.upAlias)
        '
        'spMain.Panel2
        '
        Me.spMain.Panel2.Controls.Add(Me.Cancel_Button)
        Me.spMain.Panel2.Controls.Add(Me.OK_Button)
        Me.spMain.Size = New System.Drawing.Size(532, 158)
        Me.spMain.SplitterDistance = 129
        Me.spMain.SplitterWidth = 1
        Me.spMain.TabIndex = 21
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
        Me.FormLbl.Size = New System.Drawing.Size(532, 32)
        Me.FormLbl.TabIndex = 21
        Me.FormLbl.Text = "Select Company File Settings"
        Me.FormLbl.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Dlg_CompanySel
        '
        Me.AcceptButton = Me.OK_Button
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.Cancel_Button
        Me.ClientSize = New System.Drawing.Size(532, 158)
        Me.Controls.Add(Me.spMain)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "Dlg_CompanySel"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Company Selection"
        Me.upAlias.ClientArea.ResumeLayout(False)
        Me.upAlias.ClientArea.PerformLayout()
        Me.upAlias.ResumeLayout(False)
        CType(Me.ucAliasFile, System.ComponentModel.ISupportInitialize).EndInit()
        Me.spMain.Panel1.ResumeLayout(False)
        Me.spMain.Panel2.ResumeLayout(False)
        Me.spMain.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents OK_Button As System.Windows.Forms.Button
    Friend WithEvents Cancel_Button As System.Windows.Forms.Button
    Friend WithEvents upAlias As Infragistics.Win.Misc.UltraPanel
    Friend WithEvents ucAliasFile As Infragistics.Win.UltraWinGrid.UltraCombo
    Friend WithEvents lblAliasPnl As Label
    Friend WithEvents Label5 As Label
    Friend WithEvents spMain As SplitContainer
    Friend WithEvents FormLbl As Label
End Class
