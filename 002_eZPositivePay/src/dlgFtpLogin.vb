''' <summary>
''' Logs in to an endpoint's server. The export type names the kind: "SFTP"; "FTPS" (explicit TLS) or
''' "FTPS Implicit"; else plain FTP. FtpUploadServer is host or host:port. With no stored credentials
''' the review shows this dialog, which asks for them; OK logs in. FTPSession is the logged-in session.
''' </summary>
Public Class dlgFtpLogin
    Inherits Form

    Public FTPSession As ComponentPro.IO.IFileSystem
    Private ReadOnly _exportType As String
    Private ReadOnly _endpoint As EndPointSetting
    Private ReadOnly txtId As New TextBox With {.Dock = DockStyle.Fill}
    Private ReadOnly txtPwd As New TextBox With {.Dock = DockStyle.Fill, .UseSystemPasswordChar = True}

    Public Sub New(exportType As String, endpoint As EndPointSetting)
        _exportType = If(exportType, "")
        _endpoint = endpoint
        Text = $"{AppConfig.GPPImpConfig.ServiceName} - Log in to {endpoint.FtpUploadServer}"
        ClientSize = New Size(380, 120)
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterScreen
        Dim layout As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 3, .Padding = New Padding(8)}
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 90))
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        Dim btnOK As New Button With {.Text = "OK", .Anchor = AnchorStyles.Right}
        Dim btnCancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel}
        txtId.Text = endpoint.FtpId
        layout.Controls.Add(New Label With {.Text = "User ID", .AutoSize = True}, 0, 0)
        layout.Controls.Add(txtId, 1, 0)
        layout.Controls.Add(New Label With {.Text = "Password", .AutoSize = True}, 0, 1)
        layout.Controls.Add(txtPwd, 1, 1)
        layout.Controls.Add(btnOK, 0, 2)
        layout.Controls.Add(btnCancel, 1, 2)
        Controls.Add(layout)
        AcceptButton = btnOK
        CancelButton = btnCancel
        AddHandler btnOK.Click, AddressOf OK_Click
    End Sub

    Private Sub OK_Click(sender As Object, e As EventArgs)
        Try
            ConnectToFTP(txtId.Text, txtPwd.Text, _endpoint)
            DialogResult = DialogResult.OK
        Catch ex As Exception
            Logger.log.Error("Login to " & _endpoint.FtpUploadServer & " failed.", ex)
            MessageBox.Show("Login failed: " & ex.Message, Text)
        End Try
    End Sub

    ''' <summary>Connects and logs in to the endpoint's server; throws when that fails.</summary>
    Public Sub ConnectToFTP(id As String, pwd As String, endpoint As EndPointSetting)
        Dim server() As String = endpoint.FtpUploadServer.Split(":"c)
        Dim port As Integer = If(server.Length > 1, Integer.Parse(server(1)), 0)
        If _exportType.Equals("SFTP", StringComparison.OrdinalIgnoreCase) Then
            Dim sftp As New ComponentPro.Net.Sftp()
            sftp.Connect(server(0), port)
            sftp.Authenticate(id, pwd)
            FTPSession = sftp
        Else
            Dim security As ComponentPro.Net.SecurityMode = ComponentPro.Net.SecurityMode.None
            If _exportType.Equals("FTPS", StringComparison.OrdinalIgnoreCase) Then security = ComponentPro.Net.SecurityMode.Explicit
            If _exportType.Equals("FTPS Implicit", StringComparison.OrdinalIgnoreCase) Then security = ComponentPro.Net.SecurityMode.Implicit
            Dim ftp As New ComponentPro.Net.Ftp()
            ftp.Connect(server(0), port, security)
            ftp.Authenticate(id, pwd)
            FTPSession = ftp
        End If
        Logger.log.Info($"Logged in to {endpoint.FtpUploadServer} ({_exportType}) as {id}.")
    End Sub
End Class
