' Collects business, contact and address details for registration, checks them, and saves and
' sends them through the shared StartUp.GRegConfig object. The constructor styles the form from
' AppConfig and calls SetData, which reloads the saved registration file and refills the fields
' when an earlier attempt was left at Registering. On a Register click, ValidateBusinessInfo fills
' a BusinessRegInfo and an Address from the controls or throws InvalidDataException. The click
' handler then writes the config with status Registering, calls RegisterBusiness, and writes it
' again as Registered. The Exit button and closing the form set StartUp.ExitApp; the remaining
' handlers set or clear error-provider marks or open help and web pages.
Imports RegCommon.RegCommon
Imports VelvoTix.CommonClasses
Imports VelvoTix.CommonClasses.CommonStructs

Public Class fmRegistration

    Public Sub New()
        MyBase.New()
        InitializeComponent()
        InitializeConfig()

    End Sub

    ''' <summary>
    ''' Colours and captions come from AppConfig before the saved data is loaded. The caption is
    ''' assigned twice, and the second assignment wins; for version 3.2 it becomes the service name
    ''' followed by " v3.2", leaving out build and revision.
    ''' </summary>
    Private Sub InitializeConfig()
        Dim config As New AppConfig
        Me.Text = AppConfig.GPPImpConfig.ServiceName
        tsMenu.BackColor = Color.FromArgb(AppConfig.GFIConfig.FormLblBGColor)
        tsMenu.ForeColor = Color.FromArgb(AppConfig.GFIConfig.FormLblFontColor)
        llPrivacy.BackColor = Color.FromArgb(AppConfig.GFIConfig.FormLblBGColor)
        lblBusinessInfo.ForeColor = Color.FromArgb(AppConfig.GFIConfig.SectionLblFontColor)
        lblBusinessAddr.ForeColor = Color.FromArgb(AppConfig.GFIConfig.SectionLblFontColor)
        Me.Text = AppConfig.GPPImpConfig.ServiceName & " v" & My.Application.Info.Version.Major.ToString & "." & My.Application.Info.Version.Minor.ToString
        RegisterLbl.Text = "Please enter the information below so we can register you for " _
            & AppConfig.GPPImpConfig.ServiceName & ". We value the privacy of our customers and any information you provide will be governed by our privacy policy which you may access by clicking on privacy policy link above."
        ' SetData writes to control properties, so it depends on InitializeComponent having run
        ' first in the constructor.
        SetData()
    End Sub


    ''' <summary>
    ''' Replaces StartUp.GRegConfig with whatever ReadRegistrationConfigFromFile returns for this
    ''' product name and app-data path, so any registration state held in memory is dropped in
    ''' favour of the file.
    ''' </summary>
    Public Sub SetData()
        Logger.log.Debug("Exit:" & System.Reflection.MethodInfo.GetCurrentMethod.Name)
        StartUp.GRegConfig = RegCommon.RegConfiguration.ReadRegistrationConfigFromFile(My.Application.Info.ProductName, StartUp._MyAppDataPath)
        ' Equals is case-sensitive, so any code other than exactly "US" gets the longer limits. It
        ' also empties the state combo's preset items, which leaves a typed state or province as
        ' the only input.
        If Not AppConfig.GPPImpConfig.CountryCode.Equals("US") Then
            'change max lengths for these text boxes to allow for international data  
            StateCB.MaxLength = 50
            PhoneNbrTB.MaxLength = 50
            ZIPTB.MaxLength = 50
            StateCB.Items.Clear()
        End If

        ' Only a record still at Registering is reloaded; that is the status written just before
        ' the service call, so a failed attempt can be retried without retyping. The stored email
        ' fills both email boxes so the match check passes unchanged.
        If StartUp.GRegConfig.RegStatus = ClientStatus.Registering Then
            BusinessNameTB.Text = StartUp.GRegConfig.BusRegInfo.BusinessName
            CompanyTypeCB.Text = StartUp.GRegConfig.BusRegInfo.BusinessType
            FirstNameTB.Text = StartUp.GRegConfig.BusRegInfo.ContactFirstName
            LastNameTB.Text = StartUp.GRegConfig.BusRegInfo.ContactLastName
            TitleCB.Text = StartUp.GRegConfig.BusRegInfo.ContactTitle
            PhoneNbrTB.Text = StartUp.GRegConfig.BusRegInfo.PhoneNbr
            PhoneExtTB.Text = StartUp.GRegConfig.BusRegInfo.PhoneExt
            EmailTB.Text = StartUp.GRegConfig.BusRegInfo.Email
            VerifyEmailTB.Text = StartUp.GRegConfig.BusRegInfo.Email
            Address1TB.Text = StartUp.GRegConfig.Addr.Addr1
            Address2TB.Text = StartUp.GRegConfig.Addr.Addr2
            CityTB.Text = StartUp.GRegConfig.Addr.City
            StateCB.Text = StartUp.GRegConfig.Addr.State
            ZIPTB.Text = StartUp.GRegConfig.Addr.Zip
        End If

        Logger.log.Debug("Exit:" & System.Reflection.MethodInfo.GetCurrentMethod.Name)
    End Sub

    Private Sub RegisterBtn_Click(sender As Object, e As EventArgs) Handles RegisterBtn.Click
        Logger.log.Debug("Enter:" & System.Reflection.MethodInfo.GetCurrentMethod.Name)

        Dim processComplete As Boolean = True
        Dim fmProcess As New fmProcessing

        Try
            'Perform data validations

            Dim fiAddress As New VelvoTix.CommonClasses.Address
            Dim oRegInfo As New CommonStructs.BusinessRegInfo
            fmProcess.SetText(AppConfig.GPPImpConfig.ServiceName, My.Resources.SendingRegInfo)
            fmProcess.Show()
            fmProcess.Activate()
            fmProcess.Refresh()
            ' The work that follows runs on the UI thread, so the pause and the second Refresh let
            ' the processing window paint before anything blocks.
            System.Threading.Thread.Sleep(500)
            fmProcess.Refresh()
            ' When any required field is empty this throws InvalidDataException, which skips the
            ' inner Try and lands in the outer handler, so nothing is written or sent.
            ValidateBusinessInfo(oRegInfo, fiAddress)

            'Register the business
            Try
                StartUp.GRegConfig.FIName = ""
                StartUp.GRegConfig.Addr = fiAddress
                StartUp.GRegConfig.BusRegInfo = oRegInfo
                ' The country saved here comes from StartUp._AcctingSoftwareCountry, not from the
                ' AppConfig country code that SetData uses to size the fields.
                StartUp.GRegConfig.CountryCode = StartUp._AcctingSoftwareCountry
                StartUp.GRegConfig.FSPID = AppConfig.GPPImpConfig.FSPID
                StartUp.GRegConfig.ProductName = My.Application.Info.ProductName
                ' Registering is written to the file before RegisterBusiness, so if the call
                ' throws, the file keeps that status and SetData refills the form on the next
                ' start.
                StartUp.GRegConfig.RegStatus = ClientStatus.Registering
                StartUp.GRegConfig.SetPath(StartUp._MyAppDataPath)
                StartUp.GRegConfig.Write()
                'CR 47639 - sets status before registering so pending registrations will not go to both
                'registration and pending registrations
                StartUp.GRegConfig.RegisterBusiness(My.Application.Info.ProductName)
                'Chnage status to registered
                Dim client As String
                ' The message is chosen by AppConfig.GFIConfig.FSPID being non-zero, while the
                ' FSPID saved above comes from GPPImpConfig. In either case the "<%EmailAddr%>"
                ' token is replaced with the configured contact email.
                If AppConfig.GFIConfig.FSPID <> 0 Then
                    client = My.Resources.FIRegAccepted.Replace("<%EmailAddr%>", AppConfig.GPPImpConfig.ContactEmail)
                Else
                    client = My.Resources.RegAccepted.Replace("<%EmailAddr%>", AppConfig.GPPImpConfig.ContactEmail)
                End If

                ' Registered is only reached and written when RegisterBusiness returns without an
                ' exception.
                StartUp.GRegConfig.RegStatus = ClientStatus.Registered
                Logger.log.Debug("Attempated registration. Status: " & StartUp.GRegConfig.RegStatus.ToString)
                StartUp.GRegConfig.Write()
                ' The processing window is hidden and pending messages are pumped, so it
                ' disappears before the modal message box blocks.
                fmProcess.Hide()
                Application.DoEvents()
                MsgBox(client, vbInformation, "Informational")
                ' The form is hidden rather than closed, so FormClosed is not raised and
                ' StartUp.ExitApp is not set on success.
                Me.Hide()
            Catch dataEx As SaveRegFileException
                fmProcess.Hide()
                Logger.log.Debug("Could ot save registration information.", dataEx)
                MsgBox(My.Resources.ErrorRegFileSave.Replace("<%Support%>",
                           AppConfig.GPPImpConfig.ContactText) & ControlChars.CrLf & ControlChars.CrLf & "Error: " & dataEx.Message, vbExclamation, "Error")
            Catch webEx As SaveRegtoWSException
                fmProcess.Hide()
                Logger.log.Debug("Error calling registration service.", webEx)
                MsgBox(My.Resources.ErrorSendRegtoWS & ControlChars.CrLf & ControlChars.CrLf & "Error: " & webEx.Message, vbExclamation, "Error")
            End Try
        Catch ex As System.IO.InvalidDataException
            ' This outer handler gets the validation failure thrown by ValidateBusinessInfo. The
            ' error-provider marks set during validation stay on the fields alongside this
            ' message.
            fmProcess.Hide()
            Logger.log.Debug("Invalid Data exception.", ex)
            MsgBox(My.Resources.InvalidDataInput & ControlChars.CrLf & ControlChars.CrLf & "Error: " & ex.Message, vbExclamation, "Error")
        Catch ex As Exception
            fmProcess.Hide()
            Logger.log.Debug("Error registering the user.", ex)
            MsgBox(My.Resources.ErrorUnexpected.Replace("<%Support%>",
                           AppConfig.GPPImpConfig.ContactText) & ControlChars.CrLf & ControlChars.CrLf & "Error: " & ex.Message, vbExclamation, "Error")
        End Try

        ' Every exception is caught above, so the processing form is disposed on each path through
        ' the handler.
        fmProcess.Dispose()
        Logger.log.Debug("Exit:" & System.Reflection.MethodInfo.GetCurrentMethod.Name)
    End Sub

    Private Sub DemoBtn_Click(sender As Object, e As EventArgs)
        PPImportUIProcess.ProcessDemoRequest(Me)
    End Sub

    ''' <summary>
    ''' Validating and Validated for the street address apply the same check, so its error mark
    ''' updates both while focus leaves and after it has left.
    ''' </summary>
    Private Sub Address1TB_Validating(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Address1TB.Validating
        If Address1TB.Text.Length > 0 Then
            RegistrationEP.SetError(Address1TB, "")
        Else
            RegistrationEP.SetError(Address1TB, "Business Address is required.")
        End If
    End Sub

    ''' <summary>
    ''' Every required field is checked instead of stopping at the first gap, so all missing fields
    ''' are marked at once. Passing fields are copied into oBusinessReg as they pass, even if a
    ''' later field fails; the caller drops the partial result because an exception follows. ByRef
    ''' lets the assignments reach the caller's variables even if these types are structures.
    ''' </summary>
    Public Sub ValidateBusinessInfo(ByRef oBusinessReg As CommonStructs.BusinessRegInfo, ByRef oAddress As Address)
        Logger.log.Debug("Enter:" & System.Reflection.MethodInfo.GetCurrentMethod.Name)

        Dim missingData As Boolean

        'Validate business information --controls that are required.
        If BusinessNameTB.Text.Length = 0 Then
            missingData = True
            RegistrationEP.SetError(BusinessNameTB,
                                        "Business Name is required.")
        Else
            RegistrationEP.SetError(BusinessNameTB, "")
            oBusinessReg.BusinessName = BusinessNameTB.Text
        End If

        If LastNameTB.Text.Length = 0 Then
            missingData = True
            RegistrationEP.SetError(LastNameTB,
                                        "Contact Last Name is required.")
        Else
            RegistrationEP.SetError(LastNameTB, "")
            oBusinessReg.ContactLastName = LastNameTB.Text
        End If

        If FirstNameTB.Text.Length = 0 Then
            missingData = True
            RegistrationEP.SetError(FirstNameTB,
                                       "Contact First Name is required.")
        Else
            RegistrationEP.SetError(FirstNameTB, "")
            oBusinessReg.ContactFirstName = FirstNameTB.Text
        End If

        If EmailTB.Text.Length = 0 Then
            missingData = True
            RegistrationEP.SetError(EmailTB,
                                       "Contact Email is required.")
        Else
            ' The comparison ignores case by upper-casing both values. A filled email with an
            ' empty verify box fails here, and only the verify box gets the error mark.
            If EmailTB.Text.ToUpper.Equals(VerifyEmailTB.Text.ToUpper) Then
                RegistrationEP.SetError(EmailTB, "")
                RegistrationEP.SetError(VerifyEmailTB, "")
                oBusinessReg.Email = EmailTB.Text
            Else
                missingData = True
                RegistrationEP.SetError(EmailTB, "")
                RegistrationEP.SetError(VerifyEmailTB, "The verify email address does not match the email address.")
            End If
        End If
        If PhoneNbrTB.Text.Length = 0 Then
            missingData = True
            RegistrationEP.SetError(PhoneNbrTB, "Phone number is required.")
        Else
            RegistrationEP.SetError(PhoneNbrTB, "")
            oBusinessReg.PhoneNbr = PhoneNbrTB.Text
        End If
        If Address1TB.Text.Length = 0 Then
            missingData = True
            RegistrationEP.SetError(Address1TB, "The street address is required.")
        Else
            RegistrationEP.SetError(Address1TB, "")
        End If
        If CityTB.Text.Length = 0 Then
            missingData = True
            RegistrationEP.SetError(CityTB, "The city is required.")
        Else
            RegistrationEP.SetError(CityTB, "")
        End If
        If StateCB.Text.Length = 0 Then
            missingData = True
            RegistrationEP.SetError(StateCB, "The state/providence is required.")
        Else
            RegistrationEP.SetError(StateCB, "")
        End If

        If ZIPTB.Text.Length = 0 Then
            missingData = True
            RegistrationEP.SetError(ZIPTB, "Zip/Postal code is required.")
        Else
            RegistrationEP.SetError(ZIPTB, "")
        End If


        ' The address and optional fields are copied only when every check passes. When it fails,
        ' oAddress is left untouched and the exception message comes from a resource.
        If missingData Then
            Dim exc As New System.IO.InvalidDataException(My.Resources.ErrorMissingRequiredData)
            Throw exc
        Else
            'set the business infomation settings
            With oAddress
                .Addr1 = Address1TB.Text
                .Addr2 = Address2TB.Text
                .City = CityTB.Text
                .State = StateCB.Text
                .Zip = ZIPTB.Text
                ' Zip4 and ContactSuffix have no input on this form and are always saved as empty
                ' strings.
                .Zip4 = ""
            End With

            oBusinessReg.BusinessType = CompanyTypeCB.Text
            oBusinessReg.ContactTitle = TitleCB.Text
            oBusinessReg.ContactSuffix = ""
            oBusinessReg.PhoneExt = PhoneExtTB.Text
            ' The accounting software version and year come from StartUp rather than from this
            ' form, so they are attached to each registration that passes validation.
            oBusinessReg.SoftwareVersion = StartUp._AcctingSoftwareVersion
            oBusinessReg.SoftwareYear = StartUp._AcctingSoftwareYear
        End If
        Logger.log.Debug("Exit:" & System.Reflection.MethodInfo.GetCurrentMethod.Name)
    End Sub

    Private Sub Address1TB_Validated(sender As Object, e As EventArgs) Handles Address1TB.Validated
        If Address1TB.Text.Length > 0 Then
            RegistrationEP.SetError(Address1TB, "")
        Else
            RegistrationEP.SetError(Address1TB, "Business Address is required.")
        End If
    End Sub

    Private Sub BusinessNameTB_Validating(sender As Object, e As System.ComponentModel.CancelEventArgs)
        If BusinessNameTB.Text.Length > 0 Then
            RegistrationEP.SetError(BusinessNameTB, "")
        Else
            RegistrationEP.SetError(BusinessNameTB, "Business Name is required.")
        End If
    End Sub

    Private Sub CityTB_Validating(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles CityTB.Validating
        If CityTB.Text.Length > 0 Then
            RegistrationEP.SetError(CityTB, "")
        Else
            RegistrationEP.SetError(CityTB, "City  is required.")
        End If
    End Sub

    Private Sub ZIPTB_Validating(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles ZIPTB.Validating
        If ZIPTB.Text.Length > 0 Then
            RegistrationEP.SetError(ZIPTB, "")
        Else
            RegistrationEP.SetError(ZIPTB, "Zip/Postal Code is required.")
        End If
    End Sub

    Private Sub LastNameTB_Validating(sender As Object, e As System.ComponentModel.CancelEventArgs)
        If LastNameTB.Text.Length > 0 Then
            RegistrationEP.SetError(LastNameTB, "")
        Else
            RegistrationEP.SetError(LastNameTB, "Contact's Last Name  is required.")
        End If
    End Sub

    Private Sub FirstNameTB_Validating(sender As Object, e As System.ComponentModel.CancelEventArgs)
        If FirstNameTB.Text.Length > 0 Then
            RegistrationEP.SetError(FirstNameTB, "")
        Else
            RegistrationEP.SetError(FirstNameTB, "Contact's First Name  is required.")
        End If
    End Sub


    Private Sub EmailTB_Validating(sender As Object, e As System.ComponentModel.CancelEventArgs)
        If EmailTB.TextLength > 0 Then
            RegistrationEP.SetError(EmailTB, "")
        Else
            RegistrationEP.SetError(EmailTB,
                                        "Please enter a valid email address.")
        End If
    End Sub

    Private Sub VerifyEmailTB_Validating(sender As Object, e As System.ComponentModel.CancelEventArgs)
        ' This check compares with OrdinalIgnoreCase, while ValidateBusinessInfo upper-cases both
        ' values; the two agree for ordinary ASCII addresses.
        If Not (VerifyEmailTB.Text.Equals(EmailTB.Text, System.StringComparison.OrdinalIgnoreCase)) Then
            RegistrationEP.SetError(VerifyEmailTB, "The verify email address does not match the email address.")
        Else
            RegistrationEP.SetError(VerifyEmailTB, "")
        End If
    End Sub

    ''' <summary>
    ''' The Exit button sets the exit flag and hides the form, which leaves it to StartUp to stop
    ''' the application. Closing the window sets the same flag below.
    ''' </summary>
    Private Sub ExitBtn_Click(sender As Object, e As EventArgs) Handles ExitBtn.Click
        StartUp.ExitApp = True
        Me.Hide()
    End Sub

    ''' <summary>
    ''' Closing the window any way other than the Exit button sets the same exit flag, so StartUp
    ''' sees both paths alike.
    ''' </summary>
    Private Sub RegistrationForm_FormClosed(sender As Object, e As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed
        StartUp.ExitApp = True
    End Sub

    Private Sub llPrivacy_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles llPrivacy.LinkClicked
        PPImportUIProcess.GotoFIPrivacySite()
    End Sub
#Region "help menu"
    ''' <summary>
    ''' Each help item passes the "Registration" section and its own topic key to ShowHelp.
    ''' </summary>
    Private Sub tsmRegHome_Click(sender As Object, e As EventArgs) Handles tsmRegHome.Click
        Logger.log.Debug("Enter:" & System.Reflection.MethodInfo.GetCurrentMethod.Name)
        PPImportUIProcess.ShowHelp("Registration", "Home")
        Logger.log.Debug("Exit:" & System.Reflection.MethodInfo.GetCurrentMethod.Name)
    End Sub

    Private Sub tsmRegWindow_Click(sender As Object, e As EventArgs) Handles tsmRegWindow.Click
        Logger.log.Debug("Enter:" & System.Reflection.MethodInfo.GetCurrentMethod.Name)
        PPImportUIProcess.ShowHelp("Registration", "Window")
        Logger.log.Debug("Exit:" & System.Reflection.MethodInfo.GetCurrentMethod.Name)
    End Sub

    Private Sub tsmRegHow_Click(sender As Object, e As EventArgs) Handles tsmRegHow.Click
        Logger.log.Debug("Enter:" & System.Reflection.MethodInfo.GetCurrentMethod.Name)
        PPImportUIProcess.ShowHelp("Registration", "HowDoI")
        Logger.log.Debug("Exit:" & System.Reflection.MethodInfo.GetCurrentMethod.Name)
    End Sub

    Private Sub tsmRegAbout_Click(sender As Object, e As EventArgs) Handles tsmRegAbout.Click
        Logger.log.Debug("Enter:" & System.Reflection.MethodInfo.GetCurrentMethod.Name)
        ' Unlike the other items in this menu, About opens the site through GotoFISite instead of
        ' a help topic.
        PPImportUIProcess.GotoFISite()
        Logger.log.Debug("Exit:" & System.Reflection.MethodInfo.GetCurrentMethod.Name)
    End Sub

#End Region


End Class
