' Hosts the web registration flow in a browser control. Once the page reports the business as
' registered, the form copies the page's hidden fields into a new shared registration config and
' writes it to disk. The constructor points the hidden browser at the welcome page. Each completed
' load is checked in DocumentCompleted, which reloads the welcome page when the page is canceled,
' saves the registration on Registered, or sets ExitApp on Exit. Both outcomes only hide the form,
' and the caller reads GRegConfig or ExitApp afterwards.
Imports VelvoTix.CommonClasses
Imports System.Windows.Forms
Imports RegCommon.RegCommon
Imports RegCommon.RegConfiguration

Public Class webRegistration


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
        ' The same welcome URL is rebuilt in DocumentCompleted when the page is canceled. FSPID is
        ' padded to four digits, so 5 gives 0005.
        strURL = String.Concat(FI_CS_URL, productName + "/gsWelcome.aspx?FSPID=", FSPID.ToString("0000"), "&ProductName=" & productName)
        ' The browser stays hidden until a document that is not a canceled page finishes loading.
        wbReg.Visible = False
        wbReg.Url = New Uri(strURL)

        Logger.log.Debug("Exit:" & System.Reflection.MethodBase.GetCurrentMethod().Name)
    End Sub

    Public Sub SetURL(ByVal url As String)
        Logger.log.Debug("Enter:" & System.Reflection.MethodBase.GetCurrentMethod().Name)

        wbReg.Navigate(url)

        Logger.log.Debug("Exit:" & System.Reflection.MethodBase.GetCurrentMethod().Name)
    End Sub

    Private Sub wbReg_DocumentCompleted(sender As Object, e As WebBrowserDocumentCompletedEventArgs) Handles wbReg.DocumentCompleted
        Logger.log.Debug("Enter:" & System.Reflection.MethodBase.GetCurrentMethod().Name)
        wbReg.ScrollBarsEnabled = True
        Dim doc As HtmlDocument
        Dim wb As WebBrowser
        wb = CType(sender, WebBrowser)
        doc = wb.Document
        ' A page whose title contains Canceled sends the browser back to the welcome page instead
        ' of being shown. Visibility is left unchanged on this path.
        If doc.Title.Contains("Canceled") Then
            Dim FSPID = AppConfig.GFIConfig.FSPID
            Dim productName = My.Application.Info.ProductName.Replace(" ", "")
            Dim FI_CS_URL = AppConfig.GFIConfig.FI_CS_URL
            Dim strURL = String.Concat(FI_CS_URL, productName + "/gsWelcome.aspx?FSPID=", FSPID.ToString("0000"), "&ProductName=" & productName)
            wbReg.Url = New Uri(strURL)
        Else
            wbReg.Visible = True
            If doc.GetElementById("hdnAction").GetAttribute("Value") = "Registered" Then
                ' The address and business fields start as empty strings, so any field the page
                ' omits is saved as empty rather than Nothing.
                Dim addr As New Address
                addr.SetFullAddress("", "", "", "", "", "")
                Dim busRegInfo As New CommonStructs.BusinessRegInfo With {.BusinessName = "",
                                                                          .BusinessType = "",
                                                                          .ContactSuffix = "",
                                                                          .ContactTitle = "",
                                                                          .PhoneExt = "",
                                                                          .PhoneNbr = ""}
                ' The business name, phone and address fields are optional and are copied only
                ' when the page has the element.
                If Not doc.GetElementById("hdnBusinessName") Is Nothing Then
                    busRegInfo.BusinessName = doc.GetElementById("hdnBusinessName").GetAttribute("Value")
                End If
                If Not doc.GetElementById("hdnPhoneNbr") Is Nothing Then
                    busRegInfo.PhoneNbr = doc.GetElementById("hdnPhoneNbr").GetAttribute("Value")
                End If

                If Not doc.GetElementById("hdnAddr1") Is Nothing Then
                    addr.Addr1 = doc.GetElementById("hdnAddr1").GetAttribute("Value")
                End If
                If Not doc.GetElementById("hdnAddr2") Is Nothing Then
                    addr.Addr2 = doc.GetElementById("hdnAddr2").GetAttribute("Value")
                End If
                If Not doc.GetElementById("hdnCity") Is Nothing Then
                    addr.City = doc.GetElementById("hdnCity").GetAttribute("Value")
                End If
                If Not doc.GetElementById("hdnState") Is Nothing Then
                    addr.State = doc.GetElementById("hdnState").GetAttribute("Value")
                End If
                If Not doc.GetElementById("hdnZip") Is Nothing Then
                    addr.Zip = doc.GetElementById("hdnZip").GetAttribute("Value")
                End If

                ' The name, email and accounting-software fields are read without a presence
                ' check, so the page must supply them whenever it reports Registered.
                busRegInfo.ContactFirstName = doc.GetElementById("hdnFirstName").GetAttribute("Value")
                busRegInfo.ContactLastName = doc.GetElementById("hdnLastName").GetAttribute("Value")
                busRegInfo.Email = doc.GetElementById("hdnEmail").GetAttribute("Value")
                busRegInfo.SoftwareVersion = doc.GetElementById("hdnQBVersion").GetAttribute("Value")
                busRegInfo.SoftwareYear = doc.GetElementById("hdnQBYear").GetAttribute("Value")
                ' The country goes only to _AcctingSoftwareCountry and CountryCode. The version
                ' and year are kept both in the shared fields and in busRegInfo.
                _AcctingSoftwareCountry = doc.GetElementById("hdnQBCountry").GetAttribute("Value")
                _AcctingSoftwareVersion = busRegInfo.SoftwareVersion
                _AcctingSoftwareYear = busRegInfo.SoftwareYear
                ' A new RegistrationConfig replaces the shared one, so nothing from an earlier
                ' config carries over.
                GRegConfig = New RegistrationConfig
                GRegConfig.FIName = ""
                ' An empty hdnBusinessID leaves BusinessID unset and marks the client
                ' Unregistered. A non-empty value such as 42 must parse as an integer, or
                ' Integer.Parse throws.
                If Not String.IsNullOrEmpty(doc.GetElementById("hdnBusinessID").GetAttribute("Value")) Then
                    GRegConfig.BusinessID = Integer.Parse(doc.GetElementById("hdnBusinessID").GetAttribute("Value"))
                    GRegConfig.RegStatus = RegCommon.RegCommon.ClientStatus.Registered
                Else
                    GRegConfig.RegStatus = RegCommon.RegCommon.ClientStatus.Unregistered
                End If

                GRegConfig.Addr = addr
                GRegConfig.BusRegInfo = busRegInfo
                GRegConfig.CountryCode = _AcctingSoftwareCountry
                ' This FSPID comes from GPPImpConfig, while the page URLs use the FSPID from
                ' GFIConfig.
                GRegConfig.FSPID = AppConfig.GPPImpConfig.FSPID
                GRegConfig.ProductName = My.Application.Info.ProductName
                ' The path must be set before Write so the config is saved under the application
                ' data folder.
                GRegConfig.SetPath(_MyAppDataPath)
                GRegConfig.Write()
                Me.Hide()
            ElseIf doc.GetElementById("hdnAction").GetAttribute("Value") = "Exit" Then
                ExitApp = True
                Me.Hide()
            End If
        End If

        Logger.log.Debug("Exit:" & System.Reflection.MethodBase.GetCurrentMethod().Name)
    End Sub

    Private Sub wbRegistration_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        Logger.log.Debug("Showing registration page.")

    End Sub

    Private Sub wbReg_Navigated(sender As Object, e As WebBrowserNavigatedEventArgs) Handles wbReg.Navigated
        Dim tesT As String = ""
    End Sub

    Private Sub wbReg_Navigating(sender As Object, e As WebBrowserNavigatingEventArgs) Handles wbReg.Navigating
        Dim tesT As String = ""
    End Sub
End Class
