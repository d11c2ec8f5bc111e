<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class dlgFtpLogin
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(dlgFtpLogin))
        Me.lblForm = New System.Windows.Forms.Label()
        Me.tlpFields = New System.Windows.Forms.TableLayoutPanel()
        Me.lblServer = New System.Windows.Forms.Label()
        Me.lblId = New System.Windows.Forms.Label()
        Me.txtId = New System.Windows.Forms.TextBox()
        Me.lblPwd = New System.Windows.Forms.Label()
        Me.txtPwd = New System.Windows.Forms.TextBox()
        Me.lblError = New System.Windows.Forms.Label()
        Me.tlpButtons = New System.Windows.Forms.TableLayoutPanel()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.tlpFields.SuspendLayout()
        Me.tlpButtons.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblForm
        '
        Me.lblForm.BackColor = System.Drawing.SystemColors.ControlDarkDark
        Me.lblForm.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblForm.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblForm.ForeColor = System.Drawing.SystemColors.ControlLightLight
        Me.lblForm.Location = New System.Drawing.Point(0, 0)
        Me.lblForm.Name = "lblForm"
        Me.lblForm.Padding = New System.Windows.Forms.Padding(10, 0, 0, 0)
        Me.lblForm.Size = New System.Drawing.Size(460, 49)
        Me.lblForm.TabIndex = 0
        Me.lblForm.Text = "FTP Login"
        Me.lblForm.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'tlpFields
        '
        Me.tlpFields.ColumnCount = 2
        Me.tlpFields.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 100.0!))
        Me.tlpFields.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tlpFields.Controls.Add(Me.lblServer, 0, 0)
        Me.tlpFields.Controls.Add(Me.lblId, 0, 1)
        Me.tlpFields.Controls.Add(Me.txtId, 1, 1)
        Me.tlpFields.Controls.Add(Me.lblPwd, 0, 2)
        Me.tlpFields.Controls.Add(Me.txtPwd, 1, 2)
        Me.tlpFields.Controls.Add(Me.lblError, 0, 3)
        Me.tlpFields.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlpFields.Location = New System.Drawing.Point(0, 49)
        Me.tlpFields.Name = "tlpFields"
        Me.tlpFields.Padding = New System.Windows.Forms.Padding(10, 5, 10, 0)
        Me.tlpFields.RowCount = 4
        Me.tlpFields.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 48.0!))
        Me.tlpFields.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 32.0!))
        Me.tlpFields.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 32.0!))
        Me.tlpFields.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tlpFields.Size = New System.Drawing.Size(460, 187)
        Me.tlpFields.TabIndex = 1
        '
        'lblServer
        '
        Me.tlpFields.SetColumnSpan(Me.lblServer, 2)
        Me.lblServer.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblServer.ForeColor = System.Drawing.Color.DimGray
        Me.lblServer.Name = "lblServer"
        Me.lblServer.TabIndex = 0
        Me.lblServer.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblId
        '
        Me.lblId.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblId.Name = "lblId"
        Me.lblId.TabIndex = 1
        Me.lblId.Text = "User ID"
        Me.lblId.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'txtId
        '
        Me.txtId.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtId.Name = "txtId"
        Me.txtId.TabIndex = 2
        '
        'lblPwd
        '
        Me.lblPwd.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblPwd.Name = "lblPwd"
        Me.lblPwd.TabIndex = 3
        Me.lblPwd.Text = "Password"
        Me.lblPwd.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'txtPwd
        '
        Me.txtPwd.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtPwd.Name = "txtPwd"
        Me.txtPwd.TabIndex = 4
        Me.txtPwd.UseSystemPasswordChar = True
        '
        'lblError
        '
        Me.tlpFields.SetColumnSpan(Me.lblError, 2)
        Me.lblError.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblError.ForeColor = System.Drawing.Color.Firebrick
        Me.lblError.Name = "lblError"
        Me.lblError.TabIndex = 5
        '
        'tlpButtons
        '
        Me.tlpButtons.ColumnCount = 2
        Me.tlpButtons.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlpButtons.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlpButtons.Controls.Add(Me.btnOK, 0, 0)
        Me.tlpButtons.Controls.Add(Me.btnCancel, 1, 0)
        Me.tlpButtons.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.tlpButtons.Location = New System.Drawing.Point(0, 236)
        Me.tlpButtons.Name = "tlpButtons"
        Me.tlpButtons.RowCount = 1
        Me.tlpButtons.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tlpButtons.Size = New System.Drawing.Size(460, 44)
        Me.tlpButtons.TabIndex = 2
        '
        'btnOK
        '
        Me.btnOK.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(152, 34)
        Me.btnOK.TabIndex = 0
        Me.btnOK.Text = "OK"
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(152, 34)
        Me.btnCancel.TabIndex = 1
        Me.btnCancel.Text = "Cancel"
        '
        'dlgFtpLogin
        '
        Me.AcceptButton = Me.btnOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 17.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(460, 280)
        Me.Controls.Add(Me.tlpFields)
        Me.Controls.Add(Me.tlpButtons)
        Me.Controls.Add(Me.lblForm)
        Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.2!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "dlgFtpLogin"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "FTP Login"
        Me.tlpFields.ResumeLayout(False)
        Me.tlpFields.PerformLayout()
        Me.tlpButtons.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents lblForm As Label
    Friend WithEvents tlpFields As TableLayoutPanel
    Friend WithEvents lblServer As Label
    Friend WithEvents lblId As Label
    Friend WithEvents txtId As TextBox
    Friend WithEvents lblPwd As Label
    Friend WithEvents txtPwd As TextBox
    Friend WithEvents lblError As Label
    Friend WithEvents tlpButtons As TableLayoutPanel
    Friend WithEvents btnOK As Button
    Friend WithEvents btnCancel As Button
End Class
