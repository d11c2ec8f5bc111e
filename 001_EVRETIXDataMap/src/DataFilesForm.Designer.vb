<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DataFilesForm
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(DataFilesForm))
        Me.CancelBtn = New System.Windows.Forms.Button()
        Me.HelpPanel = New System.Windows.Forms.Panel()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.CopyrightLL = New System.Windows.Forms.LinkLabel()
        Me.FormLbl = New System.Windows.Forms.Label()
        Me.SaveBtn = New System.Windows.Forms.Button()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.DGV_MappingFiles = New System.Windows.Forms.DataGridView()
        Me.SubscriptionKey = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.SubscriptionDate = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Description = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.FileName = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DisplayName = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.GroupID = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Active = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.Pnl_MF = New System.Windows.Forms.Panel()
        Me.Lbl_MapFiles = New System.Windows.Forms.Label()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.HelpPanel.SuspendLayout()
        CType(Me.DGV_MappingFiles, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Pnl_MF.SuspendLayout()
        Me.Panel2.SuspendLayout()
        Me.SuspendLayout()
        '
        'CancelBtn
        '
        Me.CancelBtn.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.CancelBtn.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CancelBtn.Location = New System.Drawing.Point(376, 273)
        Me.CancelBtn.Name = "CancelBtn"
        Me.CancelBtn.Size = New System.Drawing.Size(75, 23)
        Me.CancelBtn.TabIndex = 50
        Me.CancelBtn.Text = "Cancel"
        Me.CancelBtn.UseVisualStyleBackColor = True
        '
        'HelpPanel
        '
        Me.HelpPanel.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.HelpPanel.Controls.Add(Me.Button1)
        Me.HelpPanel.Location = New System.Drawing.Point(588, -3)
        Me.HelpPanel.Name = "HelpPanel"
        Me.HelpPanel.Size = New System.Drawing.Size(92, 32)
        Me.HelpPanel.TabIndex = 48
        '
        'Button1
        '
        Me.Button1.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.Button1.BackColor = System.Drawing.SystemColors.Control
        Me.Button1.FlatAppearance.BorderColor = System.Drawing.Color.White
        Me.Button1.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.Button1.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Button1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Button1.Location = New System.Drawing.Point(11, 5)
        Me.Button1.Margin = New System.Windows.Forms.Padding(0)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(75, 23)
        Me.Button1.TabIndex = 23
        Me.Button1.Text = "Help"
        Me.Button1.UseVisualStyleBackColor = False
        '
        'CopyrightLL
        '
        Me.CopyrightLL.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.CopyrightLL.Font = New System.Drawing.Font("Verdana", 6.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CopyrightLL.Location = New System.Drawing.Point(199, 297)
        Me.CopyrightLL.Name = "CopyrightLL"
        Me.CopyrightLL.Size = New System.Drawing.Size(280, 23)
        Me.CopyrightLL.TabIndex = 47
        Me.CopyrightLL.TabStop = True
        Me.CopyrightLL.Text = "Copyright © 2008 Example Software Co. All rights reserved. "
        Me.CopyrightLL.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'FormLbl
        '
        Me.FormLbl.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.FormLbl.BackColor = System.Drawing.SystemColors.ControlDarkDark
        Me.FormLbl.Font = New System.Drawing.Font("Verdana", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormLbl.ForeColor = System.Drawing.SystemColors.HighlightText
        Me.FormLbl.Location = New System.Drawing.Point(-2, -3)
        Me.FormLbl.Name = "FormLbl"
        Me.FormLbl.Padding = New System.Windows.Forms.Padding(10, 0, 0, 0)
        Me.FormLbl.Size = New System.Drawing.Size(682, 32)
        Me.FormLbl.TabIndex = 46
        Me.FormLbl.Text = "Data Mapping Files"
        Me.FormLbl.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'SaveBtn
        '
        Me.SaveBtn.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.SaveBtn.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.SaveBtn.Location = New System.Drawing.Point(227, 273)
        Me.SaveBtn.Name = "SaveBtn"
        Me.SaveBtn.Size = New System.Drawing.Size(75, 23)
        Me.SaveBtn.TabIndex = 49
        Me.SaveBtn.Text = "Save"
        Me.SaveBtn.UseVisualStyleBackColor = True
        '
        'ToolTip1
        '
        Me.ToolTip1.IsBalloon = True
        Me.ToolTip1.ToolTipIcon = System.Windows.Forms.ToolTipIcon.Info
        Me.ToolTip1.ToolTipTitle = "Information"
        '
        'DGV_MappingFiles
        '
        Me.DGV_MappingFiles.AllowUserToAddRows = False
        Me.DGV_MappingFiles.AllowUserToDeleteRows = False
        Me.DGV_MappingFiles.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.DGV_MappingFiles.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DGV_MappingFiles.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.Active, Me.GroupID, Me.DisplayName, Me.FileName, Me.Description, Me.SubscriptionDate, Me.SubscriptionKey})
        Me.DGV_MappingFiles.Location = New System.Drawing.Point(0, 52)
        Me.DGV_MappingFiles.Name = "DGV_MappingFiles"
        Me.DGV_MappingFiles.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.DGV_MappingFiles.Size = New System.Drawing.Size(654, 179)
        Me.DGV_MappingFiles.TabIndex = 1
        '
        'SubscriptionKey
        '
        Me.SubscriptionKey.HeaderText = "Subscription Key"
        Me.SubscriptionKey.Name = "SubscriptionKey"
        Me.SubscriptionKey.ReadOnly = True
        Me.SubscriptionKey.Visible = False
        Me.SubscriptionKey.Width = 125
        '
        'SubscriptionDate
        '
        Me.SubscriptionDate.DataPropertyName = "SubscriptionDate"
        Me.SubscriptionDate.HeaderText = "Subscription Date"
        Me.SubscriptionDate.Name = "SubscriptionDate"
        Me.SubscriptionDate.Visible = False
        Me.SubscriptionDate.Width = 125
        '
        'Description
        '
        Me.Description.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.Description.DataPropertyName = "Description"
        Me.Description.FillWeight = 67.0!
        Me.Description.HeaderText = "Description"
        Me.Description.Name = "Description"
        '
        'FileName
        '
        Me.FileName.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None
        Me.FileName.DataPropertyName = "FileName"
        Me.FileName.FillWeight = 33.0!
        Me.FileName.HeaderText = "FileName"
        Me.FileName.Name = "FileName"
        Me.FileName.Visible = False
        Me.FileName.Width = 261
        '
        'DisplayName
        '
        Me.DisplayName.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.DisplayName.DataPropertyName = "DisplayName"
        Me.DisplayName.FillWeight = 33.0!
        Me.DisplayName.HeaderText = "Name"
        Me.DisplayName.Name = "DisplayName"
        '
        'GroupID
        '
        Me.GroupID.DataPropertyName = "GroupID"
        Me.GroupID.HeaderText = "GroupID"
        Me.GroupID.Name = "GroupID"
        Me.GroupID.Visible = False
        '
        'Active
        '
        Me.Active.DataPropertyName = "Active"
        Me.Active.HeaderText = "Active"
        Me.Active.Name = "Active"
        Me.Active.ReadOnly = True
        Me.Active.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.Active.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic
        Me.Active.Width = 75
        '
        'Pnl_MF
        '
        Me.Pnl_MF.Controls.Add(Me.Lbl_MapFiles)
        Me.Pnl_MF.Dock = System.Windows.Forms.DockStyle.Top
        Me.Pnl_MF.Location = New System.Drawing.Point(0, 0)
        Me.Pnl_MF.Name = "Pnl_MF"
        Me.Pnl_MF.Size = New System.Drawing.Size(653, 23)
        Me.Pnl_MF.TabIndex = 2
        '
        'Lbl_MapFiles
        '
        Me.Lbl_MapFiles.AutoSize = True
        Me.Lbl_MapFiles.Font = New System.Drawing.Font("Verdana", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Lbl_MapFiles.Location = New System.Drawing.Point(4, 3)
        Me.Lbl_MapFiles.Name = "Lbl_MapFiles"
        Me.Lbl_MapFiles.Size = New System.Drawing.Size(107, 16)
        Me.Lbl_MapFiles.TabIndex = 1
        Me.Lbl_MapFiles.Text = "Mapping Files"
        '
        'Panel2
        '
        Me.Panel2.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Panel2.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel2.Controls.Add(Me.Label1)
        Me.Panel2.Controls.Add(Me.Pnl_MF)
        Me.Panel2.Controls.Add(Me.DGV_MappingFiles)
        Me.Panel2.Location = New System.Drawing.Point(12, 35)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(655, 232)
        Me.Panel2.TabIndex = 52
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(4, 26)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(567, 23)
        Me.Label1.TabIndex = 3
        Me.Label1.Text = "The following data mapping files have been created.  If a file is inactive, the su" & _
            "bscription has run out for that file.  "
        '
        'DataFilesForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(679, 318)
        Me.Controls.Add(Me.CancelBtn)
        Me.Controls.Add(Me.HelpPanel)
        Me.Controls.Add(Me.CopyrightLL)
        Me.Controls.Add(Me.FormLbl)
        Me.Controls.Add(Me.SaveBtn)
        Me.Controls.Add(Me.Panel2)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "DataFilesForm"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.[Show]
        Me.Text = "Data Mapping Files"
        Me.HelpPanel.ResumeLayout(False)
        CType(Me.DGV_MappingFiles, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Pnl_MF.ResumeLayout(False)
        Me.Pnl_MF.PerformLayout()
        Me.Panel2.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents CancelBtn As System.Windows.Forms.Button
    Friend WithEvents HelpPanel As System.Windows.Forms.Panel
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents CopyrightLL As System.Windows.Forms.LinkLabel
    Friend WithEvents FormLbl As System.Windows.Forms.Label
    Friend WithEvents SaveBtn As System.Windows.Forms.Button
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents DGV_MappingFiles As System.Windows.Forms.DataGridView
    Friend WithEvents Active As System.Windows.Forms.DataGridViewCheckBoxColumn
    Friend WithEvents GroupID As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DisplayName As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents FileName As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Description As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents SubscriptionDate As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents SubscriptionKey As DataGridViewTextBoxColumn
    Friend WithEvents Pnl_MF As System.Windows.Forms.Panel
    Friend WithEvents Lbl_MapFiles As System.Windows.Forms.Label
    Friend WithEvents Panel2 As Panel
    Friend WithEvents Label1 As Label
End Class
