' Shows the software key page in a browser control and acts on what the page reports. The
' constructor builds the page URL from the FSPID and the business ID in GRegConfig, so GRegConfig
' must already be filled in. DocumentCompleted reads the hidden fields hdnAction and hdnStatus. On
' success it starts demo mode, saves a validated key, or sets ExitApp. Closing the window also
' sets ExitApp, while the success paths only hide the form.
Imports VelvoTix.CommonClasses
Imports System.Windows.Forms

Public Class webSoftwareKey


    Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        InitializeConfig()

    End Sub

    Private Sub InitializeConfig()
        Logger.log.Debug("Enter:" & System.Reflection.MethodBase.GetCurrentMethod().Name)

        Me.Text = AppConfig.GPPImpConfig.ServiceName + " v" + My.Application.Info.Version.Major.ToString & "." & My.Application.Info.Version.Minor.ToString

        Dim strURL As String
        Dim FSPID = AppConfig.GFIConfig.FSPID
        Dim productName = My.Application.Info.ProductName.Replace(" ", "")
        Dim FI_CS_URL = AppConfig.GFIConfig.FI_CS_URL
        ' Unlike FSPID, the business ID is not padded, so 7 is sent as 7.
        strURL = String.Concat(FI_CS_URL, productName + "/gsSoftwareKey.aspx?FSPID=", FSPID.ToString("0000"), "&BusinessID=", GRegConfig.BusinessID.ToString)
        wbSoftware.Url = New Uri(strURL)

        Logger.log.Debug("Exit:" & System.Reflection.MethodBase.GetCurrentMethod().Name)
    End Sub

    Public Sub SetURL(ByVal url As String)
        Logger.log.Debug("Enter:" & System.Reflection.MethodBase.GetCurrentMethod().Name)

        wbSoftware.Navigate(url)

        Logger.log.Debug("Exit:" & System.Reflection.MethodBase.GetCurrentMethod().Name)
    End Sub

    Private Sub wbReg_DocumentCompleted(sender As Object, e As WebBrowserDocumentCompletedEventArgs) Handles wbSoftware.DocumentCompleted
        Logger.log.Debug("Enter:" & System.Reflection.MethodBase.GetCurrentMethod().Name)
        Dim doc As HtmlDocument
        Dim wb As WebBrowser
        wb = CType(sender, WebBrowser)
        doc = wb.Document

        wbSoftware.ScrollBarsEnabled = True
        Try
            ' hdnAction is read before hdnStatus. If either element is missing the call throws,
            ' and the Catch resizes the form to show the raw page.
            Dim wbAction = doc.GetElementById("hdnAction").GetAttribute("Value")
            ' A status other than Success does nothing, so the page stays up for the user.
            If doc.GetElementById("hdnStatus").GetAttribute("Value") = "Success" Then
                If wbAction = "Demo" Then
                    GDemoImportNbr = 0
                    ShowDemo = True
                    Logger.log.Info("Demo of software valdiated.")
                    Me.Hide()
                ElseIf wbAction = "KeyValidated" Then
                    Dim key = doc.GetElementById("hdnSoftwareKey").GetAttribute("Value")
                    ' The key must have at least four dash-separated parts, such as
                    ' AAAA-BBBB-CCCC-DDDD. Fewer parts throw an index error that the Catch
                    ' handles, and the key is not saved.
                    Dim sofKey = key.Split("-"c)
                    _SoftwareKey.SaveSoftwareKey(My.Application.Info.ProductName, sofKey(0), sofKey(1), sofKey(2), sofKey(3))
                    Dim msg As String
                    msg = My.Resources.KeyAccepted.Replace("<%AppName%>", AppConfig.GPPImpConfig.ServiceName)
                    MsgBox(msg, MsgBoxStyle.OkOnly, "Informational")
                    Logger.log.Info("Softwarekey entered and validated. ")
                    Me.Hide()
                ElseIf wbAction = "Exit" Then
                    ExitApp = True
                    Logger.log.Info("gsSoftware said exit the application")
                    Me.Hide()
                Else
                    Logger.log.Error("Unknown response received from gsSoftware.aspx")
                End If
            End If

        Catch ex As Exception
            Logger.log.Debug("Error navigating to software key server. Error: " & doc.Body.InnerHtml)
            wbSoftware.ScrollBarsEnabled = True
            Me.Height = 600
            Me.Width = 800
        End Try

        Logger.log.Debug("Exit:" & System.Reflection.MethodBase.GetCurrentMethod().Name)
    End Sub

    ''' <summary>
    ''' Hide does not raise FormClosed, so this runs only when the form is actually closed, such as
    ''' by the user, and treats that as a request to exit.
    ''' </summary>
    Private Sub wbSoftwareKey_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        ExitApp = True
    End Sub

    Private Sub wbRegistration_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        Logger.log.Debug("Showing registration page.")

    End Sub

End Class
