<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DataMapFiles
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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
        Me.Label1 = New System.Windows.Forms.Label()
        Me.SaveBtn = New System.Windows.Forms.Button()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.Pnl_MF = New System.Windows.Forms.Panel()
        Me.Lbl_MapFiles = New System.Windows.Forms.Label()
        Me.DGV_MappingFiles = New System.Windows.Forms.DataGridView()
        Me.Active = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.GroupID = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DisplayName = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.FileName = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Description = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.SubscriptionDate = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.SubscriptionKey = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Panel2.SuspendLayout()
        Me.Pnl_MF.SuspendLayout()
        CType(Me.DGV_MappingFiles, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(4, 26)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(567, 23)
        Me.Label1.TabIndex = 3
        Me.Label1.Text = "The following data mapping files have been created.  If a file is inactive, the s" & _
    "ubscription has run out for that file.  "
        '
        'SaveBtn
        '
        Me.SaveBtn.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.SaveBtn.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.SaveBtn.Location = New System.Drawing.Point(268, 291)
        Me.SaveBtn.Name = "SaveBtn"
        Me.SaveBtn.Size = New System.Drawing.Size(75, 23)
        Me.SaveBtn.TabIndex = 53
        Me.SaveBtn.Text = "Save"
        Me.SaveBtn.UseVisualStyleBackColor = True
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
        Me.Panel2.Location = New System.Drawing.Point(3, 3)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(604, 282)
        Me.Panel2.TabIndex = 55
        '
        'Pnl_MF
        '
        Me.Pnl_MF.Controls.Add(Me.Lbl_MapFiles)
        Me.Pnl_MF.Dock = System.Windows.Forms.DockStyle.Top
        Me.Pnl_MF.Location = New System.Drawing.Point(0, 0)
        Me.Pnl_MF.Name = "Pnl_MF"
        Me.Pnl_MF.Size = New System.Drawing.Size(602, 23)
        Me.Pnl_MF.TabIndex = 2
        '
        'Lbl_MapFiles
        '
        Me.Lbl_MapFiles.AutoSize = True
        Me.Lbl_MapFiles.Font = New System.Drawing.Font("Verdana", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Lbl_MapFiles.Location = New System.Drawing.Point(4, 3)
        Me.Lbl_MapFiles.Name = "Lbl_MapFiles"
        Me.Lbl_MapFiles.Size = New System.Drawing.Size(145, 16)
        Me.Lbl_MapFiles.TabIndex = 1
        Me.Lbl_MapFiles.Text = "Data Mapping Files"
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
        Me.DGV_MappingFiles.Size = New System.Drawing.Size(603, 229)
        Me.DGV_MappingFiles.TabIndex = 1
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
        'GroupID
        '
        Me.GroupID.DataPropertyName = "GroupID"
        Me.GroupID.HeaderText = "GroupID"
        Me.GroupID.Name = "GroupID"
        Me.GroupID.Visible = False
        '
        'DisplayName
        '
        Me.DisplayName.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.DisplayName.DataPropertyName = "DisplayName"
        Me.DisplayName.FillWeight = 33.0!
        Me.DisplayName.HeaderText = "Name"
        Me.DisplayName.Name = "DisplayName"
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
        'Description
        '
        Me.Description.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.Description.DataPropertyName = "Description"
        Me.Description.FillWeight = 67.0!
        Me.Description.HeaderText = "Description"
        Me.Description.Name = "Description"
        '
        'SubscriptionDate
        '
        Me.SubscriptionDate.DataPropertyName = "SubscriptionDate"
        Me.SubscriptionDate.HeaderText = "Subscription Date"
        Me.SubscriptionDate.Name = "SubscriptionDate"
        Me.SubscriptionDate.Visible = False
        Me.SubscriptionDate.Width = 125
        '
        'SubscriptionKey
        '
        Me.SubscriptionKey.HeaderText = "Subscription Key"
        Me.SubscriptionKey.Name = "SubscriptionKey"
        Me.SubscriptionKey.ReadOnly = True
        Me.SubscriptionKey.Visible = False
        Me.SubscriptionKey.Width = 125
        '
        'DataMapFiles
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.SaveBtn)
        Me.Controls.Add(Me.Panel2)
        Me.Name = "DataMapFiles"
        Me.Size = New System.Drawing.Size(610, 317)
        Me.Panel2.ResumeLayout(False)
        Me.Pnl_MF.ResumeLayout(False)
        Me.Pnl_MF.PerformLayout()
        CType(Me.DGV_MappingFiles, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents Label1 As Label
    Friend WithEvents SaveBtn As Button
    Friend WithEvents Panel2 As Panel
    Friend WithEvents Pnl_MF As Panel
    Friend WithEvents Lbl_MapFiles As Label
    Friend WithEvents DGV_MappingFiles As DataGridView
    Friend WithEvents Active As DataGridViewCheckBoxColumn
    Friend WithEvents GroupID As DataGridViewTextBoxColumn
    Friend WithEvents DisplayName As DataGridViewTextBoxColumn
    Friend WithEvents FileName As DataGridViewTextBoxColumn
    Friend WithEvents Description As DataGridViewTextBoxColumn
    Friend WithEvents SubscriptionDate As DataGridViewTextBoxColumn
    Friend WithEvents SubscriptionKey As DataGridViewTextBoxColumn
End Class
