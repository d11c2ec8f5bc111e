''' <summary>
''' Logs in to the server of an endpoint whose export type is not "File". The export type names the
''' kind: "FTP" (plain), "FTPS" (explicit TLS), "FTPS-Implicit" (implicit TLS) or "SFTP"; the endpoint's
''' FtpUploadServer is "host" or "host:port" (no port: 21, 990 for implicit TLS, 22 for SFTP).
''' The review calls ConnectToFTP with the endpoint's stored id and password, or shows this dialog when
''' the endpoint stores none: OK logs in with what the user typed; a failed login shows why, and the user
''' may try again or cancel. FTPSession is the logged-in session.
''' An FTPS server's certificate is accepted only when it validates: it chains to a root certificate the
''' machine or the user trusts and names the server's host. A self-signed one is accepted once the user
''' has added it to their trusted root certificates.
''' </summary>
Public Class dlgFtpLogin

    Public FTPSession As ComponentPro.IO.IFileSystem
    Private ReadOnly _exportType As String
    Private ReadOnly _endpoint As EndPointSetting

    Public Sub New(exportType As String, endpoint As EndPointSetting)

        ' This call is required by the designer.
        InitializeComponent()

        _exportType = If(exportType, "")
        _endpoint = endpoint
        Text = AppConfig.GPPImpConfig.ServiceName & " - FTP Login"
        lblForm.BackColor = Color.FromArgb(AppConfig.GFIConfig.FormLblBGColor)
        lblForm.ForeColor = Color.FromArgb(AppConfig.GFIConfig.FormLblFontColor)
        lblServer.Text = $"Log in to {endpoint.FtpUploadServer} ({_exportType}) to upload the positive pay file."
        txtId.Text = endpoint.FtpId
    End Sub

    Private Sub dlgFtpLogin_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        If txtId.TextLength > 0 Then txtPwd.Focus() Else txtId.Focus()
    End Sub

    ''' <summary>Logs in with the id and password typed; on failure the dialog stays open and shows why.</summary>
    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        lblError.Text = ""
        Cursor = Cursors.WaitCursor
        Try
            ConnectToFTP(txtId.Text, txtPwd.Text, _endpoint)
            DialogResult = DialogResult.OK
        Catch ex As Exception
            Logger.log.Error($"Login to {_endpoint.FtpUploadServer} failed.", ex)
            lblError.Text = "Login failed: " & ex.Message
            txtPwd.SelectAll()
            txtPwd.Focus()
        Finally
            Cursor = Cursors.Default
        End Try
    End Sub

    ''' <summary>Connects and logs in to the endpoint's server by the export type's kind; throws when that fails.</summary>
    Public Sub ConnectToFTP(id As String, password As String, endpoint As EndPointSetting)
        Dim server() As String = endpoint.FtpUploadServer.Split(":"c)
        Dim port As Integer = If(server.Length > 1, Integer.Parse(server(1)), 0)
        Select Case _exportType.ToUpperInvariant()
            Case "SFTP"
                Dim sftp As New ComponentPro.Net.Sftp()
                sftp.Connect(server(0), port)
                sftp.Authenticate(id, password)
                FTPSession = sftp
            Case "FTP", "FTPS", "FTPS-IMPLICIT"
                Dim security As ComponentPro.Net.SecurityMode = ComponentPro.Net.SecurityMode.None
                If _exportType.ToUpperInvariant() = "FTPS" Then security = ComponentPro.Net.SecurityMode.Explicit
                If _exportType.ToUpperInvariant() = "FTPS-IMPLICIT" Then security = ComponentPro.Net.SecurityMode.Implicit
                Dim ftp As New ComponentPro.Net.Ftp()
                ftp.Connect(server(0), port, security)
                ftp.Authenticate(id, password)
                FTPSession = ftp
            Case Else
                Throw New NotSupportedException($"The export type '{_exportType}' of endpoint {endpoint.EndPointName} is not FTP, FTPS, FTPS-Implicit or SFTP.")
        End Select
        Logger.log.Info($"Logged in to {endpoint.FtpUploadServer} ({_exportType}) as {id}.")
    End Sub

End Class
