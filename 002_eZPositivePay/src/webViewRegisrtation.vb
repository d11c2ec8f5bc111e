Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms
Imports VelvoTix.CommonClasses

''' <summary>
''' Form that hosts the registration site in a WebView2 control. NavigateToURL must run first to
''' create the browser and record the allowed host. After that, each completed navigation reads a
''' hidden action field from the page and then records registration, saves an activation key, turns
''' on demo mode or starts a purchase.
''' </summary>
Public Class webViewRegisrtation

    ''' <summary>
    ''' Set by NavigateToURL. NavigationCompleted compares each page's host against this one and
    ''' processes no action while it is Nothing or the hosts differ.
    ''' </summary>
    Private _registrationUri As Uri

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        InitializeConfig()
    End Sub

    ''' <summary>
    ''' Called from the constructor after InitializeComponent, so the designer controls already
    ''' exist here.
    ''' </summary>
    Private Sub InitializeConfig()

        Logger.log.Debug("Enter WebViewRegisration InitializeConfig")

        'This makes surre that the form title bar always refects the applicatio name and version.

        Me.Text = AppConfig.GPPImpConfig.ServiceName & " v" & My.Application.Info.Version.Major.ToString() + "." + My.Application.Info.Version.Minor.ToString
        ' The browser stays hidden until NavigateToURL or the first completed navigation makes it
        ' visible.
        wbvRegistration.Visible = False 'Initialize it as false on starttup

        Logger.log.Debug("Exit WebViewRegisration InitializeConfig")

    End Sub
    ''' <summary>
    ''' Parses the page HTML and copies hidden-field values into an address and a business info
    ''' object. It then updates the shared software country, version and year on StartUp and writes
    ''' a new registration configuration. Returns True only when every step, including Write,
    ''' finishes without an exception.
    ''' </summary>
    Private Function InstallRegistered(htmlString As String) As Boolean
        Logger.log.Debug("Enter WebViewRegisration InstalledRegistered")

        Dim RetVal As Boolean = False
        ' Snapshot of the shared StartUp state, so the Catch block can put it back if parsing or
        ' writing fails part way through.
        Dim prevCountry = StartUp._AcctingSoftwareCountry
        Dim prevVersion = StartUp._AcctingSoftwareVersion
        Dim prevYear = StartUp._AcctingSoftwareYear
        Dim prevRegConfig = StartUp.GRegConfig

        Try

            Dim doctument As New HtmlAgilityPack.HtmlDocument()
            doctument.LoadHtml(htmlString)

            'create the compoent address object
            Dim regAddress As New Address
            ' Starts from blank fields, so an address input missing from the page leaves an empty
            ' string rather than an unset value.
            regAddress.SetFullAddress("", "", "", "", "", "")

            'create the compoent business reg info object.
            Dim reginfo As New CommonStructs.BusinessRegInfo
            With reginfo
                .BusinessName = ""
                .BusinessType = ""
                .ContactSuffix = ""
                .ContactTitle = ""
                .PhoneExt = ""
                .PhoneNbr = ""
            End With

            'Get sthe values from the reg form
            If doctument.GetElementbyId("hdnBusinessName") IsNot Nothing Then reginfo.BusinessName = doctument.GetElementbyId("hdnBusinessName").GetAttributeValue("Value", String.Empty)
            ' Each optional field is read only when its element exists, and GetAttributeValue
            ' falls back to an empty string when the element has no value attribute.
            If doctument.GetElementbyId("hdnPhoneNbr") IsNot Nothing Then reginfo.PhoneNbr = doctument.GetElementbyId("hdnPhoneNbr").GetAttributeValue("Value", String.Empty)

            If doctument.GetElementbyId("hdnAddr1") IsNot Nothing Then regAddress.Addr1 = doctument.GetElementbyId("hdnAddr1").GetAttributeValue("Value", String.Empty)
            If doctument.GetElementbyId("hdnAddr2") IsNot Nothing Then regAddress.Addr2 = doctument.GetElementbyId("hdnAddr2").GetAttributeValue("Value", String.Empty)
            If doctument.GetElementbyId("hdnCity") IsNot Nothing Then regAddress.City = doctument.GetElementbyId("hdnCity").GetAttributeValue("Value", String.Empty)
            If doctument.GetElementbyId("hdnState") IsNot Nothing Then regAddress.State = doctument.GetElementbyId("hdnState").GetAttributeValue("Value", String.Empty)
            If doctument.GetElementbyId("hdnZip") IsNot Nothing Then regAddress.Zip = doctument.GetElementbyId("hdnZip").GetAttributeValue("Value", String.Empty)

            ' These three are read without an existence check, so a missing element throws here
            ' and the Catch block turns that into a False result with the previous state restored.
            reginfo.ContactFirstName = doctument.GetElementbyId("hdnFirstName").GetAttributeValue("Value", String.Empty)
            reginfo.ContactLastName = doctument.GetElementbyId("hdnLastName").GetAttributeValue("Value", String.Empty)
            reginfo.Email = doctument.GetElementbyId("hdnEmail").GetAttributeValue("Value", String.Empty)

            If doctument.GetElementbyId("hdnQBVersion") IsNot Nothing Then reginfo.SoftwareVersion = doctument.GetElementbyId("hdnQBVersion").GetAttributeValue("Value", String.Empty)
            If doctument.GetElementbyId("hdnQBYear") IsNot Nothing Then reginfo.SoftwareYear = doctument.GetElementbyId("hdnQBYear").GetAttributeValue("Value", String.Empty)

            'set these from the software year and version we came up with.
            StartUp._AcctingSoftwareCountry = "US"
            ' The country is fixed to US, while version and year come from the hidden fields, so
            ' they stay unset when those fields are absent.
            StartUp._AcctingSoftwareVersion = reginfo.SoftwareVersion
            StartUp._AcctingSoftwareYear = reginfo.SoftwareYear

            'Configure a registration object so we can store it
            StartUp.GRegConfig = New RegCommon.RegConfiguration.RegistrationConfig
            StartUp.GRegConfig.FIName = "" 'We have never used this for the FI.  So setting it to blank.
            ' A business ID on the page marks the client as Running, and without one the status is
            ' only Registered. Integer.Parse throws on an empty or non-numeric value, which lands
            ' in the Catch block.
            If doctument.GetElementbyId("hdnBusinessID") IsNot Nothing Then
                StartUp.GRegConfig.BusinessID = Integer.Parse(doctument.GetElementbyId("hdnBusinessID").GetAttributeValue("Value", String.Empty))
                StartUp.GRegConfig.RegStatus = RegCommon.RegCommon.ClientStatus.Running
            Else
                StartUp.GRegConfig.RegStatus = RegCommon.RegCommon.ClientStatus.Registered
            End If
            StartUp.GRegConfig.Addr = regAddress
            StartUp.GRegConfig.BusRegInfo = reginfo

            StartUp.GRegConfig.CountryCode = StartUp._AcctingSoftwareCountry
            StartUp.GRegConfig.FSPID = AppConfig.GPPImpConfig.FSPID
            StartUp.GRegConfig.ProductName = My.Application.Info.ProductName
            ' The path is set before Write so the configuration is stored under the application
            ' data path held by StartUp.
            StartUp.GRegConfig.SetPath(StartUp._MyAppDataPath)
            StartUp.GRegConfig.Write()

            RetVal = True
        Catch ex As Exception
            ' Restoring the previous values keeps StartUp matching the last configuration that was
            ' written successfully.
            Logger.log.Error("Error saving registration information.", ex)
            StartUp._AcctingSoftwareCountry = prevCountry
            StartUp._AcctingSoftwareVersion = prevVersion
            StartUp._AcctingSoftwareYear = prevYear
            StartUp.GRegConfig = prevRegConfig
        End Try

        Return RetVal

    End Function


    ''' <summary>
    ''' Runs after every navigation, including the first load and each form post on the registration
    ''' site, so it can fire several times while the form is open.
    ''' </summary>
    Private Async Sub wbvRegistration_NavigationCompleted(sender As Object, e As CoreWebView2NavigationCompletedEventArgs) Handles wbvRegistration.NavigationCompleted
        Dim action As String

        Logger.log.Debug("Enter WebViewRegisration NavigationCompleted")

        action = "Unknown"
        wbvRegistration.Visible = True

        'Only the registration site that was opened may report an action.
        Dim currentUri As Uri = Nothing
        ' If no registration URI is set yet, the current source cannot be parsed, or its host
        ' differs (compared case-insensitively), the handler ends without reading the page.
        If _registrationUri Is Nothing OrElse
            Not Uri.TryCreate(wbvRegistration.CoreWebView2.Source, UriKind.Absolute, currentUri) OrElse
            Not String.Equals(currentUri.Host, _registrationUri.Host, StringComparison.OrdinalIgnoreCase) Then
            Logger.log.Info("Registration page is not on the registration site. No action processed.")
            Logger.log.Debug("Exit WebViewRegisration NavigationCompleted")
            Return
        End If

        'We only expect two acions from this form. Registration information needs to be recordd or 
        'it was activated and we need to process the license.
        'Note that one used to be called install, its intent was the same as a device sign in to activate it.
        Dim actionCheck = Await wbvRegistration.CoreWebView2.ExecuteScriptWithResultAsync("document.getElementById('hdnAction').value;")
        ' ExecuteScriptWithResultAsync returns the script value as JSON, so a string arrives
        ' quoted, for example "registered" wrapped in quotes, and deserializing it yields the bare
        ' word registered.
        If actionCheck.Succeeded Then
            action = (Newtonsoft.Json.JsonConvert.DeserializeObject(actionCheck.ResultAsJson)).ToString()
            ' The whole document comes back as one JSON string and is decoded the same way before
            ' it is handed to InstallRegistered.
            Dim reultHTML = Await wbvRegistration.CoreWebView2.ExecuteScriptWithResultAsync("document.documentElement.outerHTML;")
            Dim retHtml As String = (Newtonsoft.Json.JsonConvert.DeserializeObject(reultHTML.ResultAsJson)).ToString()
            ' Actions are matched case-insensitively by lowercasing. An action that matches none
            ' of the four branches is ignored without a log entry.
            If action.ToLower.Equals("registered") Then
                ' On failure the form stays open, so the user can submit the registration again.
                If Not InstallRegistered(retHtml) Then
                    MessageBox.Show("There was an error saving registration information.  Please try again and the issue persists, please contact support.")
                Else
                    Logger.log.Info("Registration entered and accepted.")
                End If

            ElseIf action.ToLower.Equals("activated") Then
                'Obtain the software activation key
                Dim actionKey = Await wbvRegistration.CoreWebView2.ExecuteScriptWithResultAsync("document.getElementById('hdnActivationKey').value;")
                Dim activateKey As String = (Newtonsoft.Json.JsonConvert.DeserializeObject(actionKey.ResultAsJson)).ToString()
                ' The key is expected as four dash-separated groups. For example,
                ' AAAA-BBBB-CCCC-DDDD gives the four parts passed in order to SaveSoftwareKey.
                Dim parts() As String = activateKey.Split("-"c)
                StartUp._SoftwareKey.SaveSoftwareKey(My.Application.Info.ProductName, parts(0), parts(1), parts(2), parts(3))
                Dim Msg = My.Resources.KeyAccepted.Replace("<%AppName%>", AppConfig.GPPImpConfig.ServiceName)
                ' DialogResult is set before Hide, so a caller that opened the form with
                ' ShowDialog sees OK.
                Me.DialogResult = DialogResult.OK
                Logger.log.Info("Softwarekey entered and validated. ")
                Me.Hide()
            ElseIf action.ToLower.Equals("demo") Then
                'Demo mode id triggered
                StartUp.GDemoImportNbr = 0 'go as deep as we need to
                ' GDemoImportNbr is zeroed before the demo flag is raised, and the form then
                ' closes with OK just as activation does.
                StartUp.ShowDemo = True
                Logger.log.Info("Demo of software valdiated.")
                Me.DialogResult = DialogResult.OK
                Me.Hide()
            ElseIf action.ToLower.Equals("purchase") Then
                'Purchase was trigger
                PPImportUIProcess.PurchaseNow()
                ' The form stays open after a purchase, so the user can return to registration or
                ' activation.
                Logger.log.Info("Purchase clicked on registration.")
            End If
        Else
            ' Reached only when the action script itself fails, so action still holds "Unknown" at
            ' this point.
            Logger.log.Info($"Unknown action returned from registration. Actiion:{action}")
        End If

        Logger.log.Debug("Exit WebViewRegisration NavigationCompleted")

    End Sub

    ''' <summary>
    ''' As an Async Sub it cannot be awaited, so the browser may still be initializing when the call
    ''' returns. The navigation handler ignores pages until _registrationUri is set.
    ''' </summary>
    Public Async Sub NavigateToURL(url As String)

        Logger.log.Debug("Enter WebViewRegisration SetURL")

        ' The browser's user data folder sits under the roaming application data folder, so each
        ' call reuses the same folder.
        Dim wvLocation As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Selbemex Systems Inc"
        Dim env As CoreWebView2Environment = Await CoreWebView2Environment.CreateAsync(Nothing, wvLocation)
        ' The control must finish creating its CoreWebView2 with this environment before the
        ' Settings below can be changed.
        Await wbvRegistration.EnsureCoreWebView2Async(env)
        ' Browser shortcut keys and the default right-click menu are turned off, so the user
        ' interacts with the registration page only through its own controls.
        wbvRegistration.CoreWebView2.Settings.AreBrowserAcceleratorKeysEnabled = False
        wbvRegistration.CoreWebView2.Settings.AreDefaultContextMenusEnabled = False
        ' The URI is recorded before Source is set, so the first NavigationCompleted already has a
        ' host to compare. New Uri throws on a relative or malformed url.
        _registrationUri = New Uri(url)
        wbvRegistration.Source = _registrationUri
        wbvRegistration.Visible = True
        Me.TopLevel = True

        Logger.log.Debug("Exit WebViewRegisration SetURL")

    End Sub
End Class
