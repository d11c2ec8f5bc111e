<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class fmExportedTransactions
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim Appearance1 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
        Dim Appearance2 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(fmExportedTransactions))
        Me.scmain = New System.Windows.Forms.SplitContainer()
        Me.scBody = New System.Windows.Forms.SplitContainer()
        Me.FormLbl = New System.Windows.Forms.Label()
        Me.UltraPanel2 = New Infragistics.Win.Misc.UltraPanel()
        Me.ugCheckData = New Infragistics.Win.UltraWinGrid.UltraGrid()
        Me.btnClose = New System.Windows.Forms.Button()
        CType(Me.scmain, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.scmain.Panel1.SuspendLayout()
        Me.scmain.Panel2.SuspendLayout()
        Me.scmain.SuspendLayout()
        CType(Me.scBody, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.scBody.Panel1.SuspendLayout()
        Me.scBody.Panel2.SuspendLayout()
        Me.scBody.SuspendLayout()
        Me.UltraPanel2.ClientArea.SuspendLayout()
        Me.UltraPanel2.SuspendLayout()
        CType(Me.ugCheckData, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'scmain
        '
        Me.scmain.Dock = System.Windows.Forms.DockStyle.Fill
        Me.scmain.IsSplitterFixed = True
        Me.scmain.Location = New System.Drawing.Point(0, 0)
        Me.scmain.Margin = New System.Windows.Forms.Padding(4)
        Me.scmain.Name = "scmain"
        Me.scmain.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'scmain.Panel1
        '
        Me.scmain.Panel1.Controls.Add(Me.scBody)
        '
        'scmain.Panel2
        '
        Me.scmain.Panel2.Controls.Add(Me.btnClose)
        Me.scmain.Size = New System.Drawing.Size(1144, 613)
        Me.scmain.SplitterDistance = 562
        Me.scmain.SplitterWidth = 1
        Me.scmain.TabIndex = 0
        '
        'scBody
        '
        Me.scBody.BackColor = System.Drawing.Color.White
        Me.scBody.Dock = System.Windows.Forms.DockStyle.Fill
        Me.scBody.IsSplitterFixed = True
        Me.scBody.Location = New System.Drawing.Point(0, 0)
        Me.scBody.Margin = New System.Windows.Forms.Padding(4)
        Me.scBody.Name = "scBody"
        Me.scBody.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'scBody.Panel1
        '
        Me.scBody.Panel1.Controls.Add(Me.FormLbl)
        '
        'scBody.Panel2
        '
        Me.scBody.Panel2.Controls.Add(Me.UltraPanel2)
        Me.scBody.Panel2.Padding = New System.Windows.Forms.Padding(13, 12, 13, 12)
        Me.scBody.Size = New System.Drawing.Size(1144, 562)
        Me.scBody.SplitterDistance = 40
        Me.scBody.SplitterWidth = 1
        Me.scBody.TabIndex = 0
        '
        'FormLbl
        '
        Me.FormLbl.BackColor = System.Drawing.SystemColors.ControlDarkDark
        Me.FormLbl.Dock = System.Windows.Forms.DockStyle.Top
        Me.FormLbl.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormLbl.ForeColor = System.Drawing.SystemColors.ControlLightLight
        Me.FormLbl.Location = New System.Drawing.Point(0, 0)
        Me.FormLbl.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.FormLbl.Name = "FormLbl"
        Me.FormLbl.Size = New System.Drawing.Size(1144, 39)
        Me.FormLbl.TabIndex = 17
        Me.FormLbl.Text = "Exported Transactions"
        Me.FormLbl.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'UltraPanel2
        '
        Appearance2.BackColor2 = System.Drawing.SystemColors.ControlLight
        Appearance2.BackGradientStyle = Infragistics.Win.GradientStyle.Vertical
        Me.UltraPanel2.Appearance = Appearance2
        Me.UltraPanel2.BorderStyle = CType(16, Infragistics.Win.UIElementBorderStyle)
        '
        'UltraPanel2.ClientArea
        '
        Me.UltraPanel2.ClientArea.Controls.Add(Me.ugCheckData)
        Me.UltraPanel2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.UltraPanel2.Location = New System.Drawing.Point(13, 12)
        Me.UltraPanel2.Margin = New System.Windows.Forms.Padding(4)
        Me.UltraPanel2.Name = "UltraPanel2"
        Me.UltraPanel2.Size = New System.Drawing.Size(1118, 497)
        Me.UltraPanel2.TabIndex = 38
        '
        'ugCheckData
        '
        Appearance1.BackColor = System.Drawing.SystemColors.Window
        Appearance1.BorderColor = System.Drawing.SystemColors.InactiveCaption
        Me.ugCheckData.DisplayLayout.Appearance = Appearance1
        Me.ugCheckData.DisplayLayout.AutoFitStyle = Infragistics.Win.UltraWinGrid.AutoFitStyle.ResizeAllColumns
        Me.ugCheckData.DisplayLayout.BorderStyle = Infragistics.Win.UIElementBorderStyle.Solid
        Me.ugCheckData.DisplayLayout.CaptionVisible = Infragistics.Win.DefaultableBoolean.[False]
        Appearance13.BackColor = System.Drawing.SystemColors.ActiveBorder
        Appearance13.BackColor2 = System.Drawing.SystemColors.ControlDark
        Appearance13.BackGradientStyle = Infragistics.Win.GradientStyle.Vertical
        Appearance13.BorderColor = System.Drawing.SystemColors.Window
        Me.ugCheckData.DisplayLayout.GroupByBox.Appearance = Appearance13
        Appearance3.ForeColor = System.Drawing.SystemColors.GrayText
        Me.ugCheckData.DisplayLayout.GroupByBox.BandLabelAppearance = Appearance3
        Me.ugCheckData.DisplayLayout.GroupByBox.BorderStyle = Infragistics.Win.UIElementBorderStyle.Solid
        Appearance4.BackColor = System.Drawing.SystemColors.ControlLightLight
        Appearance4.BackColor2 = System.Drawing.SystemColors.Control
        Appearance4.BackGradientStyle = Infragistics.Win.GradientStyle.Horizontal
        Appearance4.ForeColor = System.Drawing.SystemColors.GrayText
        Me.ugCheckData.DisplayLayout.GroupByBox.PromptAppearance = Appearance4
        Me.ugCheckData.DisplayLayout.MaxColScrollRegions = 1
        Me.ugCheckData.DisplayLayout.MaxRowScrollRegions = 1
        Appearance5.BackColor = System.Drawing.SystemColors.Window
        Appearance5.ForeColor = System.Drawing.SystemColors.ControlText
        Me.ugCheckData.DisplayLayout.Override.ActiveCellAppearance = Appearance5
        Appearance6.BackColor = System.Drawing.SystemColors.Highlight
        Appearance6.ForeColor = System.Drawing.SystemColors.HighlightText
        Me.ugCheckData.DisplayLayout.Override.ActiveRowAppearance = Appearance6
        Me.ugCheckData.DisplayLayout.Override.AllowAddNew = Infragistics.Win.UltraWinGrid.AllowAddNew.No
        Me.ugCheckData.DisplayLayout.Override.AllowColMoving = CType(1, Infragistics.Win.UltraWinGrid.AllowColMoving)
        Me.ugCheckData.DisplayLayout.Override.AllowDelete = Infragistics.Win.DefaultableBoolean.[False]
        Me.ugCheckData.DisplayLayout.Override.AllowRowFiltering = Infragistics.Win.DefaultableBoolean.[True]
        Me.ugCheckData.DisplayLayout.Override.AllowUpdate = Infragistics.Win.DefaultableBoolean.[False]
        Me.ugCheckData.DisplayLayout.Override.BorderStyleCell = Infragistics.Win.UIElementBorderStyle.Dotted
        Me.ugCheckData.DisplayLayout.Override.BorderStyleRow = Infragistics.Win.UIElementBorderStyle.Dotted
        Appearance7.BackColor = System.Drawing.SystemColors.Window
        Me.ugCheckData.DisplayLayout.Override.CardAreaAppearance = Appearance7
        Appearance8.BorderColor = System.Drawing.Color.Silver
        Appearance8.TextTrimming = Infragistics.Win.TextTrimming.EllipsisCharacter
        Me.ugCheckData.DisplayLayout.Override.CellAppearance = Appearance8
        Me.ugCheckData.DisplayLayout.Override.CellClickAction = Infragistics.Win.UltraWinGrid.CellClickAction.EditAndSelectText
        Me.ugCheckData.DisplayLayout.Override.CellPadding = 0
        Appearance9.BackColor = System.Drawing.SystemColors.Control
        Appearance9.BackColor2 = System.Drawing.SystemColors.ControlDark
        Appearance9.BackGradientAlignment = Infragistics.Win.GradientAlignment.Element
        Appearance9.BackGradientStyle = Infragistics.Win.GradientStyle.Horizontal
        Appearance9.BorderColor = System.Drawing.SystemColors.Window
        Me.ugCheckData.DisplayLayout.Override.GroupByRowAppearance = Appearance9
        Appearance10.TextHAlignAsString = "Left"
        Me.ugCheckData.DisplayLayout.Override.HeaderAppearance = Appearance10
        Me.ugCheckData.DisplayLayout.Override.HeaderClickAction = Infragistics.Win.UltraWinGrid.HeaderClickAction.SortMulti
        Me.ugCheckData.DisplayLayout.Override.HeaderStyle = CType(2, Infragistics.Win.HeaderStyle)
        Appearance11.BackColor = System.Drawing.Color.FromArgb(CType(CType(247, Byte), Integer), CType(CType(243, Byte), Integer), CType(CType(239, Byte), Integer))
        Me.ugCheckData.DisplayLayout.Override.RowAlternateAppearance = Appearance11
        Appearance12.BackColor = System.Drawing.SystemColors.Window
        Appearance12.BorderColor = System.Drawing.Color.Silver
        Me.ugCheckData.DisplayLayout.Override.RowAppearance = Appearance12
        Me.ugCheckData.DisplayLayout.Override.RowSelectors = Infragistics.Win.DefaultableBoolean.[False]
        Me.ugCheckData.DisplayLayout.Override.SummaryDisplayArea = CType(16, Infragistics.Win.UltraWinGrid.SummaryDisplayAreas)
        Appearance14.BackColor = System.Drawing.SystemColors.ControlLight
        Me.ugCheckData.DisplayLayout.Override.TemplateAddRowAppearance = Appearance14
        Me.ugCheckData.DisplayLayout.ScrollBounds = Infragistics.Win.UltraWinGrid.ScrollBounds.ScrollToFill
        Me.ugCheckData.DisplayLayout.ScrollStyle = Infragistics.Win.UltraWinGrid.ScrollStyle.Immediate
        Me.ugCheckData.DisplayLayout.ViewStyle = Infragistics.Win.UltraWinGrid.ViewStyle.SingleBand
        Me.ugCheckData.DisplayLayout.ViewStyleBand = Infragistics.Win.UltraWinGrid.ViewStyleBand.OutlookGroupBy
        Me.ugCheckData.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ugCheckData.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ugCheckData.Location = New System.Drawing.Point(0, 0)
        Me.ugCheckData.Margin = New System.Windows.Forms.Padding(4)
        Me.ugCheckData.Name = "ugCheckData"
        Me.ugCheckData.Size = New System.Drawing.Size(1114, 493)
        Me.ugCheckData.TabIndex = 39
        Me.ugCheckData.Text = "UltraGrid1"
        '
        'btnClose
        '
        Me.btnClose.Location = New System.Drawing.Point(523, 11)
        Me.btnClose.Margin = New System.Windows.Forms.Padding(4)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(100, 28)
        Me.btnClose.TabIndex = 0
        Me.btnClose.Text = "Close"
        Me.btnClose.UseVisualStyleBackColor = True
        '
        'fmExportedTransactions
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1144, 613)
        Me.Controls.Add(Me.scmain)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.Name = "fmExportedTransactions"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Exported Transactions"
        Me.scmain.Panel1.ResumeLayout(False)
        Me.scmain.Panel2.ResumeLayout(False)
        CType(Me.scmain, System.ComponentModel.ISupportInitialize).EndInit()
        Me.scmain.ResumeLayout(False)
        Me.scBody.Panel1.ResumeLayout(False)
        Me.scBody.Panel2.ResumeLayout(False)
        CType(Me.scBody, System.ComponentModel.ISupportInitialize).EndInit()
        Me.scBody.ResumeLayout(False)
        Me.UltraPanel2.ClientArea.ResumeLayout(False)
        Me.UltraPanel2.ResumeLayout(False)
        CType(Me.ugCheckData, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents scmain As SplitContainer
    Friend WithEvents scBody As SplitContainer
    Friend WithEvents FormLbl As Label
    Friend WithEvents UltraPanel2 As Infragistics.Win.Misc.UltraPanel
    Friend WithEvents ugCheckData As Infragistics.Win.UltraWinGrid.UltraGrid
    Friend WithEvents PostivePayData As PostivePayData
    Friend WithEvents btnClose As Button
End Class
