' Shows an error page from the configured customer-service site inside a browser control, and
' turns the page's answer into a dialog result. A caller passes the error to SetURL, which builds
' the page URL and navigates the browser. When the page finishes loading, the DocumentCompleted
' handler sizes the form to fit the page. It then reads the hidden fields hdnStatus and hdnAction
' to choose OK (try again) or Cancel before disposing the form.
Imports System.Web
Imports VelvoTix.CommonClasses
Imports RegCommon.RegCommon

Public Class webQBError

    Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        InitializeConfig()

    End Sub

    Private Sub InitializeConfig()
        Logger.log.Debug("Enter:" & System.Reflection.MethodBase.GetCurrentMethod().Name)

        Me.Text = AppConfig.GPPImpConfig.ServiceName + " v" + My.Application.Info.Version.Major.ToString & "." & My.Application.Info.Version.Minor.ToString

        Logger.log.Debug("Exit:" & System.Reflection.MethodBase.GetCurrentMethod().Name)
    End Sub

    Public Sub SetURL(ByVal errorNbr As String, ByVal errorMsg As String)
        Logger.log.Debug("Enter:" & System.Reflection.MethodBase.GetCurrentMethod().Name)
        Dim strURL As String
        Dim FSPID = AppConfig.GFIConfig.FSPID
        Dim productName = My.Application.Info.ProductName.Replace(" ", "")
        Dim FI_CS_URL = AppConfig.GFIConfig.FI_CS_URL
        ' FSPID and the business ID are zero-padded to four digits, so 12 becomes 0012. Only the
        ' message is URL-encoded, so errorNbr must already be safe to put in a query string.
        strURL = String.Concat(FI_CS_URL, productName + "/gsQBError.aspx?FSPID=", FSPID.ToString("0000"), "&Businessid=", StartUp.GRegConfig.BusinessID.ToString("0000"), _
                                "&ProductName=" & productName & "&ErrorCode=" & errorNbr & "&ErrorMsg=" & HttpUtility.UrlEncode(errorMsg))
        wbReg.Navigate(strURL)
        Logger.log.Debug("Exit:" & System.Reflection.MethodBase.GetCurrentMethod().Name)
    End Sub

    Private Sub wbReg_DocumentCompleted(sender As Object, e As WebBrowserDocumentCompletedEventArgs) Handles wbReg.DocumentCompleted
        Logger.log.Debug("Enter:" & System.Reflection.MethodBase.GetCurrentMethod().Name)
        Dim doc As HtmlDocument
        Dim wb As WebBrowser
        wb = CType(sender, WebBrowser)
        doc = wb.Document
        ' A page 950 wide gives 975 > 900, so scroll bars go on and the form keeps its width. A
        ' page 500 wide turns scroll bars off and makes the form 506 wide.
        If doc.Window.Size.Width + 25 > 900 Then
            wbReg.ScrollBarsEnabled = True
        ElseIf doc.Window.Size.Width > 400 Then
            wbReg.ScrollBarsEnabled = False
            Me.Width = doc.Window.Size.Width + 6
        End If
        If doc.Window.Size.Height + 25 > 700 Then
            wbReg.ScrollBarsEnabled = True
            ' A tall page needs a vertical scroll bar, so when the page is not also too wide the
            ' form is made 17 pixels wider than in the +6 case to leave room for it.
            If doc.Window.Size.Width + 25 < 900 Then
                Me.Width = doc.Window.Size.Width + 23
            End If
        ElseIf doc.Window.Size.Height > 300 Then
            wbReg.ScrollBarsEnabled = False
            Me.Height = doc.Window.Size.Height + 25
        End If
        Try
            ' If either hidden field is missing, GetElementById returns Nothing and GetAttribute
            ' throws. Control then goes to the Catch, which shows the raw page at 800 by 600 with
            ' scroll bars.
            Dim wbStatus As String = doc.GetElementById("hdnStatus").GetAttribute("Value")
            If wbStatus = "Success" Then
                If doc.GetElementById("hdnAction").GetAttribute("Value") = "TryAgain" Then
                    Me.DialogResult = DialogResult.OK
                Else
                    Me.DialogResult = DialogResult.Cancel
                End If
                Me.Dispose()
            End If
        Catch ex As Exception
            Logger.log.Debug("Error navigating to registration server. Error: " & doc.Body.InnerHtml)
            wbReg.ScrollBarsEnabled = True
            Me.Height = 600
            Me.Width = 800
        End Try
        Logger.log.Debug("Exit:" & System.Reflection.MethodBase.GetCurrentMethod().Name)
    End Sub

    Private Sub wbRegistration_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        Logger.log.Debug("Showing QB Access Error page.")
    End Sub
End Class
