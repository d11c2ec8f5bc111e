<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ImportStatus
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents AttemptLbl As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents ErrLbl As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents CloseBtn As System.Windows.Forms.Button
    Friend WithEvents ImportLbl As System.Windows.Forms.Label
    Friend WithEvents Panel3 As System.Windows.Forms.Panel
    Friend WithEvents PicBox_Drawing As System.Windows.Forms.PictureBox
    Friend WithEvents scMain As System.Windows.Forms.SplitContainer
    Friend WithEvents FormLbl As System.Windows.Forms.Label
    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ImportStatus))
        Me.Label1 = New System.Windows.Forms.Label()
        Me.FormLbl = New System.Windows.Forms.Label()
        Me.AttemptLbl = New System.Windows.Forms.Label()
        Me.ImportLbl = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.ErrLbl = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.CloseBtn = New System.Windows.Forms.Button()
        Me.Panel3 = New System.Windows.Forms.Panel()
        Me.PicBox_Drawing = New System.Windows.Forms.PictureBox()
        Me.scMain = New System.Windows.Forms.SplitContainer()
        Me.Panel3.SuspendLayout()
        CType(Me.PicBox_Drawing, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.scMain.Panel1.SuspendLayout()
        Me.scMain.Panel2.SuspendLayout()
        Me.scMain.SuspendLayout()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(0, -1)
        Me.Label1.Name = "Label1"
        Me.Label1.Padding = New System.Windows.Forms.Padding(5, 0, 0, 0)
        Me.Label1.Size = New System.Drawing.Size(161, 33)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Attempted Imports:"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'FormLbl
        '
        Me.FormLbl.BackColor = System.Drawing.SystemColors.ControlDarkDark
        Me.FormLbl.Dock = System.Windows.Forms.DockStyle.Top
        Me.FormLbl.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormLbl.ForeColor = System.Drawing.SystemColors.ControlLightLight
        Me.FormLbl.Location = New System.Drawing.Point(0, 0)
        Me.FormLbl.Name = "FormLbl"
        Me.FormLbl.Size = New System.Drawing.Size(341, 32)
        Me.FormLbl.TabIndex = 16
        Me.FormLbl.Text = "Import Status"
        Me.FormLbl.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'AttemptLbl
        '
        Me.AttemptLbl.Anchor = System.Windows.Forms.AnchorStyles.Right
        Me.AttemptLbl.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.AttemptLbl.Location = New System.Drawing.Point(106, -1)
        Me.AttemptLbl.Name = "AttemptLbl"
        Me.AttemptLbl.Padding = New System.Windows.Forms.Padding(0, 0, 5, 0)
        Me.AttemptLbl.Size = New System.Drawing.Size(100, 33)
        Me.AttemptLbl.TabIndex = 17
        Me.AttemptLbl.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'ImportLbl
        '
        Me.ImportLbl.Anchor = System.Windows.Forms.AnchorStyles.Right
        Me.ImportLbl.BackColor = System.Drawing.Color.Transparent
        Me.ImportLbl.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ImportLbl.ForeColor = System.Drawing.SystemColors.ControlText
        Me.ImportLbl.Location = New System.Drawing.Point(106, 32)
        Me.ImportLbl.Name = "ImportLbl"
        Me.ImportLbl.Padding = New System.Windows.Forms.Padding(0, 0, 5, 0)
        Me.ImportLbl.Size = New System.Drawing.Size(100, 33)
        Me.ImportLbl.TabIndex = 19
        Me.ImportLbl.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label3
        '
        Me.Label3.BackColor = System.Drawing.Color.Transparent
        Me.Label3.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label3.Location = New System.Drawing.Point(-1, 32)
        Me.Label3.Name = "Label3"
        Me.Label3.Padding = New System.Windows.Forms.Padding(5, 0, 0, 0)
        Me.Label3.Size = New System.Drawing.Size(178, 33)
        Me.Label3.TabIndex = 18
        Me.Label3.Text = "Successful Imports:"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'ErrLbl
        '
        Me.ErrLbl.Anchor = System.Windows.Forms.AnchorStyles.Right
        Me.ErrLbl.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ErrLbl.Location = New System.Drawing.Point(106, 64)
        Me.ErrLbl.Name = "ErrLbl"
        Me.ErrLbl.Padding = New System.Windows.Forms.Padding(0, 0, 5, 0)
        Me.ErrLbl.Size = New System.Drawing.Size(100, 33)
        Me.ErrLbl.TabIndex = 21
        Me.ErrLbl.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label5
        '
        Me.Label5.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.Location = New System.Drawing.Point(0, 64)
        Me.Label5.Name = "Label5"
        Me.Label5.Padding = New System.Windows.Forms.Padding(5, 0, 0, 0)
        Me.Label5.Size = New System.Drawing.Size(177, 33)
        Me.Label5.TabIndex = 20
        Me.Label5.Text = "Errors:"
        Me.Label5.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'CloseBtn
        '
        Me.CloseBtn.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.CloseBtn.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.CloseBtn.Location = New System.Drawing.Point(133, 11)
        Me.CloseBtn.Name = "CloseBtn"
        Me.CloseBtn.Size = New System.Drawing.Size(75, 23)
        Me.CloseBtn.TabIndex = 24
        Me.CloseBtn.Text = "Close"
        '
        'Panel3
        '
        Me.Panel3.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel3.Controls.Add(Me.AttemptLbl)
        Me.Panel3.Controls.Add(Me.Label1)
        Me.Panel3.Controls.Add(Me.Label3)
        Me.Panel3.Controls.Add(Me.ImportLbl)
        Me.Panel3.Controls.Add(Me.Label5)
        Me.Panel3.Controls.Add(Me.ErrLbl)
        Me.Panel3.Location = New System.Drawing.Point(119, 54)
        Me.Panel3.Name = "Panel3"
        Me.Panel3.Size = New System.Drawing.Size(208, 99)
        Me.Panel3.TabIndex = 27
        '
        'PicBox_Drawing
        '
        Me.PicBox_Drawing.Image = My.Resources.Resources.Animated_Clock
        Me.PicBox_Drawing.Location = New System.Drawing.Point(11, 54)
        Me.PicBox_Drawing.Name = "PicBox_Drawing"
        Me.PicBox_Drawing.Size = New System.Drawing.Size(102, 98)
        Me.PicBox_Drawing.TabIndex = 28
        Me.PicBox_Drawing.TabStop = False
        Me.PicBox_Drawing.UseWaitCursor = True
        '
        'scMain
        '
        Me.scMain.BackColor = System.Drawing.SystemColors.Control
        Me.scMain.Dock = System.Windows.Forms.DockStyle.Fill
        Me.scMain.FixedPanel = System.Windows.Forms.FixedPanel.Panel2
        Me.scMain.Location = New System.Drawing.Point(0, 0)
        Me.scMain.Name = "scMain"
        Me.scMain.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'scMain.Panel1
        '
        Me.scMain.Panel1.BackColor = System.Drawing.SystemColors.ControlLightLight
        Me.scMain.Panel1.Controls.Add(Me.FormLbl)
        Me.scMain.Panel1.Controls.Add(Me.Panel3)
        Me.scMain.Panel1.Controls.Add(Me.PicBox_Drawing)
        '
        'scMain.Panel2
        '
        Me.scMain.Panel2.Controls.Add(Me.CloseBtn)
        Me.scMain.Panel2MinSize = 44
        Me.scMain.Size = New System.Drawing.Size(341, 220)
        Me.scMain.SplitterDistance = 175
        Me.scMain.SplitterWidth = 1
        Me.scMain.TabIndex = 29
        '
        'ImportStatus
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.BackColor = System.Drawing.SystemColors.ControlLightLight
        Me.ClientSize = New System.Drawing.Size(341, 220)
        Me.Controls.Add(Me.scMain)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "ImportStatus"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Bank Account Import"
        Me.Panel3.ResumeLayout(False)
        CType(Me.PicBox_Drawing, System.ComponentModel.ISupportInitialize).EndInit()
        Me.scMain.Panel1.ResumeLayout(False)
        Me.scMain.Panel2.ResumeLayout(False)
        Me.scMain.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
End Class
