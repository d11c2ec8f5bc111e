' Shows a server-hosted error page for a connection failure in an embedded WebView2 browser and
' turns the page's answer into the form's dialog result. After construction, a caller passes an
' error number and message to SetURL. SetURL prepares the browser runtime, builds the page address
' and navigates. Each completed navigation runs the handler, which reads hidden fields from the
' loaded page. A retry choice closes the form with OK; any other action closes it with Cancel.
Imports Newtonsoft
Imports Microsoft.Web.WebView2.Core
Imports VelvoTix.CommonClasses
Public Class webviewQBError
    Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        InitializeConfig()

    End Sub
    Private Sub InitializeConfig()
        Logger.log.Debug("Enter webviewQBError InitializeConfig")

        Me.Text = AppConfig.GPPImpConfig.ServiceName + " v" + My.Application.Info.Version.Major.ToString + "." + My.Application.Info.Version.Minor.ToString
        ' The browser stays hidden until a navigation completes or SetURL finishes.
        Me.wbvRegistration.Visible = False

        Logger.log.Debug("Exit webviewQBError InitializeConfig")
    End Sub
    Private Async Sub wbvRegistration_NavigationCompleted(sender As Object, e As CoreWebView2NavigationCompletedEventArgs) Handles wbvRegistration.NavigationCompleted
        Logger.log.Debug("Enter webviewQBError NavigationCompleted")
        Dim actionDesc As String = "Unknown"
        Me.wbvRegistration.Visible = True
        Dim result = Await wbvRegistration.CoreWebView2.ExecuteScriptWithResultAsync("document.getElementById('hdnStatus').value;")
        If (result.Succeeded) Then
            Dim status As String = Newtonsoft.Json.JsonConvert.DeserializeObject(result.ResultAsJson).ToString
            ' Lowercasing makes the match case-insensitive. Any other status leaves DialogResult
            ' unset and the form open.
            If status.ToString.ToLower.Equals("success") Then
                Dim result1 = Await wbvRegistration.CoreWebView2.ExecuteScriptWithResultAsync("document.getElementById('hdnAction').value;")
                actionDesc = Newtonsoft.Json.JsonConvert.DeserializeObject(result1.ResultAsJson).ToString
                If actionDesc.ToLower.Equals("tryagain") Then
                    ' Setting DialogResult on a form shown with ShowDialog closes it and returns
                    ' this value to the caller.
                    Me.DialogResult = Windows.Forms.DialogResult.OK
                Else
                    Me.DialogResult = Windows.Forms.DialogResult.Cancel
                End If

            End If

        End If
        Logger.log.Debug("Exit webviewQBError NavigationCompleted")

    End Sub
    Public Async Sub SetURL(ByVal errorNbr As String, errorMsg As String)
        Logger.log.Debug("Enter webviewQBError SetURL")


        Dim WebAppTempFolder As String = System.Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + "\Selbemex Systems Inc"

        ' Passing Nothing uses the installed WebView2 runtime; the second argument puts browser
        ' user data in a folder under the roaming AppData path.
        Dim env As CoreWebView2Environment = Await CoreWebView2Environment.CreateAsync(Nothing, WebAppTempFolder)
        Await wbvRegistration.EnsureCoreWebView2Async(env)
        Dim fspID As Integer = AppConfig.GFIConfig.FSPID
        ' FSPID is padded to four digits, so 7 becomes "0007". Only the error message is
        ' URL-encoded; the error number and product name go in as given.
        Dim RegistraionUrl As String = AppConfig.GFIConfig.AppCore_Url_Base & "Error/QBDConnectionError?fspid=" & AppConfig.GPPImpConfig.FSPID.ToString("0000") & "&productname=" & My.Application.Info.ProductName & "&ErrorCode=" & errorNbr & "&ErrorMsg=" + System.Web.HttpUtility.UrlEncode(errorMsg)
        wbvRegistration.Source = New Uri(RegistraionUrl)

        Me.wbvRegistration.Visible = True
        Me.TopLevel = True
        Logger.log.Debug("Exit webviewQBError SetURL")
    End Sub
End Class
