' Hosts an embedded browser that asks a web service whether an update applies to this
' installation. SetURL builds the query from configuration and the running version, and nothing
' loads until it is called. When the page finishes loading, the form resizes itself to fit the
' page within about 900 by 600 pixels. It then reads hidden status fields and disposes itself on
' success. Both that handler and form closing can persist the "don't show update" setting.
Imports VelvoTix.CommonClasses

Public Class webUpdate
    Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        InitializeConfig()
    End Sub

    Private Sub InitializeConfig()
        Logger.log.Debug("Enter:" & System.Reflection.MethodBase.GetCurrentMethod().Name)

        Logger.log.Debug("Exit:" & System.Reflection.MethodBase.GetCurrentMethod().Name)
    End Sub

    Public Sub SetURL()
        Logger.log.Debug("Enter:" & System.Reflection.MethodBase.GetCurrentMethod().Name)

        Dim url As String
        Dim fsp_id As Integer = AppConfig.GFIConfig.FSPID
        Dim app_name As String = My.Application.Info.ProductName.Replace(" ", "")
        Dim fi_url As String = AppConfig.GFIConfig.FI_CS_URL
        ' No separator is added between the base URL and the product name. IDs are zero-padded to
        ' four digits, so an FSPID of 7 becomes "0007".
        url = AppConfig.GFIConfig.FI_CS_URL & app_name & "/CheckUpdate.aspx?FSPID=" & fsp_id.ToString("0000") & "&BusinessID=" & StartUp.GRegConfig.BusinessID.ToString("0000") & "&Version=" & My.Application.Info.Version.ToString

        wbImport.Navigate(url)

        Logger.log.Debug("Exit:" & System.Reflection.MethodBase.GetCurrentMethod().Name)
    End Sub

    Private Sub wbReg_DocumentCompleted(ByVal sender As Object, ByVal e As System.Windows.Forms.WebBrowserDocumentCompletedEventArgs) Handles wbImport.DocumentCompleted
        Logger.log.Debug("Enter:" & System.Reflection.MethodBase.GetCurrentMethod().Name)

        Dim doc As HtmlDocument = CType(sender, WebBrowser).Document

        ' With 25 pixels of margin, a 700-wide page gives 725, so scrollbars turn off and the form
        ' becomes 706 wide. An 880-wide page gives 905, so scrollbars turn on.
        If doc.Window.Size.Width + 25 > 900 Then
            wbImport.ScrollBarsEnabled = True
        Else
            wbImport.ScrollBarsEnabled = False
            Me.Width = doc.Window.Size.Width + 6
        End If

        ' This check runs second, so its scrollbar setting overrides the width check's choice.
        If doc.Window.Size.Height + 25 > 600 Then
            wbImport.ScrollBarsEnabled = True
            If doc.Window.Size.Width + 25 < 900 Then Me.Width = doc.Window.Size.Width + 23
        Else
            wbImport.ScrollBarsEnabled = False
            Me.Height = doc.Window.Size.Height + 25
        End If

        ' A missing hidden element makes GetElementById return Nothing and throws here, which
        ' drops to the 800 by 600 fallback.
        Try
            If doc.GetElementById("hdnStatus").GetAttribute("Value") = "Success" Then
                If doc.GetElementById("hdnAction").GetAttribute("Value") = "DontShow" Then My.Settings.DontShowUpdate = True : My.Settings.Save()
                MyBase.Dispose()
            End If
        Catch ex As Exception
            Logger.log.Debug("Error navigating to update page. Error: " & doc.Body.InnerHtml)
            wbImport.ScrollBarsEnabled = True
            Me.Height = 600
            Me.Width = 800
        End Try

        Logger.log.Debug("Exit:" & System.Reflection.MethodBase.GetCurrentMethod().Name)
    End Sub

    Private Sub webGSAcctSel_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        If wbImport.Document IsNot Nothing Then
            If wbImport.Document.GetElementById("cbxDontShow") IsNot Nothing Then
                ' A checked box reports "on".
                If wbImport.Document.GetElementById("cbxDontShow").GetAttribute("Value") = "on" Then My.Settings.DontShowUpdate = True : My.Settings.Save()
            End If
        End If
    End Sub

    Private Sub wbRegistration_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        Logger.log.Debug("Showing QB Access Error page.")
    End Sub
End Class
