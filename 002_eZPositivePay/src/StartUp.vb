' Entry point that sets up logging, settings, the audit log, configuration and the software key,
' then takes one of two paths. With an "unattended" argument it checks the key and subscription
' and runs the unattended import with no UI. Otherwise it shows the splash, runs registration or
' activation in a web view dialog when needed, checks the subscription, sets static QuickBooks
' Online OAuth and accounting settings, and opens the import/export UI. The module's public fields
' are shared state read by the rest of the program. The order matters: the key and registration
' config are needed before the subscription call, and the QBO settings must be in place before
' SelectProcessExport runs.
Imports System.IO
Imports EVRETIX.DataMap
Imports QuickBooksOnline.Developer
Imports QuickBooksOnline.OAuth2
Imports QuickBooksOnline.Payload
Imports System.Reflection
Imports System.Threading
Imports QuickBooksOnline.Intuit.OAuth2Client.Core.Attributes
Imports EVRETIX.EVRETIXException
Imports System.Runtime.InteropServices
Imports VelvoTix.CommonClasses
Imports System.Net.Http.Headers
Imports System.Web
Imports Newtonsoft.Json.Linq
Imports AcctingBaseClass.CCAddressModel
Imports AcctingBaseClass.ContactModel
Imports AcctingBaseClass.POModel
Imports QuickBooksOnline.Types.CloudPlatform
Imports QuickBooksOnline.Types.Core
Imports QuickBooksOnline.ApiServices.QueryBase
Imports QuickBooksOnline.Intuit.OAuth2Client.OAuth2.Tokens
Imports EVRETIX.DataMap.Mapping
Imports System.Net.Http
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Win32

''' <summary>
''' The public fields are filled here during Main and then read as application-wide globals. Most
''' stay at their defaults until Main reaches the step that sets them.
''' </summary>
Module StartUp

    Public _MyAppDataPath As String
    Public ExitApp As Boolean
    Public ShowDemo As Boolean
    Public GDataMapper As DataMapper
    Public GDataMapForm As DataMapperForm
    Public GConfigFileID As Integer = 0
    Public GConfigFileNbr As Integer = 0
    Public GRegConfig As RegCommon.RegConfiguration.RegistrationConfig
    Public GQBCompaniesFile As CommonTables.CompanyFilesDataTable = New CommonTables.CompanyFilesDataTable
    Public GCSVFileFormat As String
    Public GApplicationSettings As PPUserApplicationSettings   'Applications and User Settings
    Public GQBOId As String = String.Empty
    Public GQBOSecret As String = String.Empty
    Public GVersion As String = String.Empty
    Public GSettingsFile As CommonTables.ImportSettingsDataTable = New CommonTables.ImportSettingsDataTable
    Public GDemoImportNbr As Integer = 0
    Public IsUnattendedMode As Boolean = False
    Public _HelpFile As String
    Public _AcctingSoftwareVersion As String
    Public _AcctingSoftwareYear As String
    Public _AcctingSoftwareCountry As String
    Public _SoftwareKey As RegCommon.SoftwareKey
    Public G_AuditLog As AuditLog.AuditLogger
    Public G_AuditlogTable As AuditLog.AuditLogDS.AuditLogDataTable
    Public IsQBOSandBox As Boolean

    <STAThread>
    Public Sub Main(ByVal args As String())
        Dim currentDomain As AppDomain = AppDomain.CurrentDomain
        ' The handlers are attached before any other startup work, so failures later in Main reach
        ' the logging and quit prompt below.
        AddHandler currentDomain.UnhandledException, AddressOf MYExceptionHandler
        AddHandler Application.ThreadException, AddressOf MYThreadHandler

        ' This flag on the accounting base class is set to True on every launch, including
        ' interactive ones. It is separate from the module's own IsUnattendedMode, which is set
        ' only on the unattended path.
        AcctingBaseClass.AcctSoftBaseClass.IsUnattendedMode = True
        Dim appSettings As VelvoTix.CommonClasses.PPUserApplicationSettings

        ' in order to prevent a dll from displaying a dialog, disable that dialog
        ' not very pretty, but it works and ignores all future requests
        ' to show the dialog.
        UpgradeSettings()
        Try
            evretixErrorMode.SetError()
        Catch ex As Exception When Environment.OSVersion.Platform = PlatformID.Unix
            ' Mono has no kernel32 SetErrorMode (EntryPointNotFoundException), nor the dialog it turns off.
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try

        'SetUp Logger
        Dim appLogger As VelvoTix.CommonClasses.Logger
        appLogger = New Logger
        appLogger.Setlogger("acctImport-Log")

        ' SpecialDirectories.CurrentUserApplicationData ends in company\product\version, so the
        ' parent is the product folder. The sandbox endpoints below are used only when an
        ' IsQBOSandBox.txt marker exists there.
        IsQBOSandBox = File.Exists(String.Format("{0}\\IsQBOSandBox.txt", Directory.GetParent(My.Computer.FileSystem.SpecialDirectories.CurrentUserApplicationData)))

        'SetUp User Application Preferences
        GApplicationSettings = VelvoTix.CommonClasses.PPUserApplicationSettings.ReadUserSettings()

        If GApplicationSettings.SetDebug Then
            ' DirectCast throws if the log4net logger is not a Hierarchy logger. When it succeeds,
            ' the level is lowered to Debug for this run only.
            DirectCast(Logger.log.Logger, log4net.Repository.Hierarchy.Logger).Level = log4net.Core.Level.Debug
        End If

        Logger.log.Debug("Started Application")

        'Initialize the Bank Account List    "IMPORTANT"
        PPImportUIProcess.BankAcctList = Nothing

        'Estdblish Application Data Folder Path and Create it if it Does Not Exist

        Dim appdatapath As String = My.Computer.FileSystem.SpecialDirectories.CurrentUserApplicationData

        _MyAppDataPath = Directory.GetParent(Directory.GetParent(appdatapath).ToString).ToString '- SetUp in the StartUp File

        'Create the Audit Log. An unreadable log is left as it is, and audit rows are then not saved.
        Try
            ' A failure here leaves G_AuditLog as Nothing. Startup goes on, and the error is only
            ' logged.
            G_AuditLog = New AuditLog.AuditLogger(_MyAppDataPath, "AuditLog.log")
        Catch ex As Exception
            Logger.log.Error("Error opening the audit log.", ex)
        End Try

        'Set Config file name for FSPID
        Dim appcfg As AppConfig = New AppConfig
        ' This loads AppConfig.GFIConfig and AppConfig.GPPImpConfig. The key store choice, the
        ' registration base URL and the FSPID below all depend on it.
        appcfg.GetConfiguration()

        'Create a Software Key Object 
        Dim appdir As String = Directory.GetParent(Directory.GetParent(My.Computer.FileSystem.SpecialDirectories.CurrentUserApplicationData).ToString).ToString

        If String.IsNullOrEmpty(GApplicationSettings.SharedDataPath) Then
            ' The default shared path is the CommonAppDataPath with its version folder removed. It
            ' is saved once so later runs reuse it, and it becomes the token location further
            ' down.
            GApplicationSettings.SharedDataPath = Directory.GetParent(Application.CommonAppDataPath).FullName
            GApplicationSettings.Save()
        End If

        _SoftwareKey = New RegCommon.SoftwareKey(My.Application.Info.ProductName, appdir, AppConfig.GFIConfig.IsUserDataStore)
        Logger.log.Info($"Key uses {AppConfig.GFIConfig.IsUserDataStore} store")
        ' The key is set on the settings class before the settings are read again. From here on,
        ' GApplicationSettings is the copy loaded after the key was in place. The first read was
        ' only needed for the debug flag and the shared path.
        VelvoTix.CommonClasses.PPUserApplicationSettings.SoftwareKey = _SoftwareKey.SoftwareKey
        'SetUp User Application Preferences
        GApplicationSettings = VelvoTix.CommonClasses.PPUserApplicationSettings.ReadUserSettings()
        '********************************************************************************************************************************************

        If args.Contains("unattended") Or args.Contains("-unattended") Then
            IsUnattendedMode = True
            If _SoftwareKey.IsValidSoftwareKey(My.Application.Info.ProductName) Then
                GRegConfig = RegCommon.RegConfiguration.ReadRegistrationConfigFromFile(My.Application.Info.ProductName, _MyAppDataPath)
                ' GetAwaiter().GetResult() blocks until the async subscription call finishes and
                ' rethrows its exception directly rather than as an AggregateException.
                Dim jobj As JObject = PPImportUIProcess.GetSubscriptionStatus(GRegConfig.BusinessID.ToString(), _SoftwareKey.SoftwareKey, My.Application.Info.ProductName, ShowDemo).GetAwaiter().GetResult()

                ' Only the exact status "Active" runs the import. Every other value, including
                ' "ActiveWarn", is logged as an expired subscription.
                If jobj("SubscriptionStatus").ToString.Equals("Active") Then
                    PPImportUIProcess.ProcessUnattended()
                Else
                    Logger.log.Info("Subscription has expired.")
                End If
            Else
                Logger.log.Info("Demo version does not allow unattended mode.")
            End If
            ' No message loop has started yet, so returning ends Main and the process.
            Application.Exit()
            Return
        End If

        Application.EnableVisualStyles()

        ExitApp = False
        'Display the Splash formPP

        With fmSplashScreen
            fmSplashScreen.Show()
            Application.DoEvents()
            fmSplashScreen.Refresh()
            ' The splash stays up for a fixed 2.5 seconds and blocks this thread. No message loop
            ' is running yet: DoEvents lets the window appear (Mono) and Refresh paints it.
            Thread.Sleep(2500)
            fmSplashScreen.Hide()
            Application.DoEvents()
        End With

        GVersion = $"{My.Application.Info.Version.Major}.{My.Application.Info.Version.Minor}.{My.Application.Info.Version.Build}.{My.Application.Info.Version.Revision}"

        Try

            ' There are three cases. A valid key only loads the registration config. A registered
            ' install without a valid key opens the activation page. Otherwise the
            ' new-registration page is opened. In the last two cases, any dialog result other than
            ' OK sets ExitApp, which skips the rest of startup.
            If _SoftwareKey.IsValidSoftwareKey(My.Application.Info.ProductName) Then
                fmSplashScreen.Hide()

                GRegConfig = RegCommon.RegConfiguration.ReadRegistrationConfigFromFile(My.Application.Info.ProductName, _MyAppDataPath)

                _AcctingSoftwareVersion = GRegConfig.BusRegInfo.SoftwareVersion
                _AcctingSoftwareYear = GRegConfig.BusRegInfo.SoftwareYear
                _AcctingSoftwareCountry = GRegConfig.CountryCode

            ElseIf (RegCommon.RegConfiguration.HasRegistered(My.Application.Info.ProductName, _MyAppDataPath, _AcctingSoftwareVersion, _AcctingSoftwareYear)) Then

                GRegConfig = RegCommon.RegConfiguration.ReadRegistrationConfigFromFile(My.Application.Info.ProductName, _MyAppDataPath)

                _AcctingSoftwareVersion = GRegConfig.BusRegInfo.SoftwareVersion
                _AcctingSoftwareYear = GRegConfig.BusRegInfo.SoftwareYear
                _AcctingSoftwareCountry = GRegConfig.CountryCode

                fmSplashScreen.Hide()
                Application.DoEvents()

                Dim urlreg As String = String.Format("{0}Registration/Activate?businessid={1}&productname={2}&productversion={3}",
                                                         AppConfig.GFIConfig.AppCore_Url_Base,
                                                         GRegConfig.BusinessID.ToString(),
                                                         My.Application.Info.ProductName,
                                                         GVersion)


                webViewRegisrtation.NavigateToURL(urlreg)

                webViewRegisrtation.TopLevel = True

                If Not webViewRegisrtation.ShowDialog() = Windows.Forms.DialogResult.OK Then
                    ExitApp = True
                End If

            Else

                'The Application Has not been Registered, and is not installed.

                Try
                    fmSplashScreen.Hide()
                    Application.DoEvents()

                    webViewRegisrtation.TopLevel = True

                    ' FSPID is formatted with "0000", so 42 becomes "0042". This branch does not
                    ' load GRegConfig, so it keeps whatever value it had before the subscription
                    ' call below.
                    Dim url As String = String.Format("{0}Registration?fspid={1}&productname={2}&productversion={3}",
                                                      AppConfig.GFIConfig.AppCore_Url_Base,
                                                      AppConfig.GPPImpConfig.FSPID.ToString("0000"),
                                                      My.Application.Info.ProductName,
                                                      GVersion)
                    webViewRegisrtation.NavigateToURL(url)
                    If Not webViewRegisrtation.ShowDialog() = Windows.Forms.DialogResult.OK Then
                        ExitApp = True
                    End If
                Catch exapp As Exception
                    Logger.log.Error("Error registering application.", exapp)
                    ' The error is logged here and again by the outer Catch. The Finally block
                    ' still closes the application.
                    Throw exapp
                End Try

            End If

            If Not ExitApp Then

                Dim jObj As JObject = PPImportUIProcess.GetSubscriptionStatus(GRegConfig.BusinessID.ToString(), _SoftwareKey.SoftwareKey, My.Application.Info.ProductName, ShowDemo).GetAwaiter().GetResult()

                ' ShowDemo is passed to the subscription call, and its value afterwards decides
                ' the path. When it is True, the status switch is skipped and ExitApp keeps the
                ' value left by registration.
                If Not ShowDemo Then 'The Real App is starting.
                    Application.DoEvents()
                    ' Each failing status shows a message and sets ExitApp. "ActiveWarn" opens the
                    ' warning URL and continues. "Expired" opens the renewal URL and stops. Any
                    ' status not listed stops startup.
                    If Not jObj Is Nothing Then
                        Select Case jObj("SubscriptionStatus").ToString()
                            Case "Expired"
                                Logger.log.Info("Subsription has expired.")
                                MsgBox("Your subscription has expired. Click Ok to launch browser for renewing your subscription.", MsgBoxStyle.Information, "Subscription Validation")
                                Process.Start(jObj("ExpiredUrl").ToString())
                                ExitApp = True
                            Case "GraceExpired"
                                Logger.log.Info("Subsription Grace period ended.")
                                MsgBox($"We have been unable to verify your subscription.  Your subscription needs to be verified every 14 days though the internet.  Please verify you internet connection and launch application again.", MsgBoxStyle.Information, "Subscription Verification")
                                ExitApp = True
                            Case "Invalid"
                                Logger.log.Info("Subsription is invalid")
                                MsgBox($"Subscription Validation Error.  Please contact support for assistance.", MsgBoxStyle.Information, "Subscription Validation")
                                ExitApp = True
                            Case "Unknown"
                                Logger.log.Info("Subsription has unknown status")
                                MsgBox($"Subscription Validation Error.  Please contact support for assistance.", MsgBoxStyle.Information, "Subscription Validation")
                                ExitApp = True
                            Case "InstallInactive"
                                Logger.log.Info("Subsription has InstallInactive status")
                                MsgBox($"Your installation has been deactivated.  Please contact support for assistance and provide Businessid of {GRegConfig.BusinessID.ToString()}.", MsgBoxStyle.Information, "Subscription Validation")
                                ExitApp = True
                            Case "ActiveWarn"
                                Logger.log.Info("Subsription is expiring. Displaying warning.")
                                Process.Start(jObj("WarnUrl").ToString())
                                ExitApp = False
                            Case "Active"
                                ExitApp = False
                            Case Else
                                ExitApp = True
                                Logger.log.Info($"Unknown subscription status {jObj("SubscriptionStatus")}")
                        End Select
                    Else
                        Logger.log.Info("Getting Subscription status return nothing.")
                        ExitApp = True
                    End If
                End If
                Application.DoEvents()

                ' These static settings are assigned even when ExitApp is already True. The QBO
                ' provider reads them when the UI connects, so they must be set before
                ' SelectProcessExport.
                AcctingBaseClass.AcctSoftBaseClass.TokenLocation = GApplicationSettings.SharedDataPath
                AcctingBaseClass.AcctSoftBaseClass.SoftwareKey = _SoftwareKey.SoftwareKey
                AcctingBaseClass.AcctSoftBaseClass.UseProvidedKeys = True
                QuickBooksOnline.QBOProviderOAuth2.ProvidedClientId = StartUp.GQBOId
                QuickBooksOnline.QBOProviderOAuth2.ProvidedClientSecret = StartUp.GQBOSecret

                ' The marker-file check from earlier chooses between the sandbox and production
                ' discovery document and API host. Both branches use the same OAuth site.
                If IsQBOSandBox Then
                    QuickBooksOnline.QBOProviderOAuth2.ProvidedDiscoveryUri = "https://developer.api.intuit.com/.well-known/openid_sandbox_configuration/"
                    QuickBooksOnline.QBOProviderOAuth2.ProvidedBaseURL = "sandbox-quickbooks.api.intuit.com"
                    QuickBooksOnline.QBOProviderOAuth2.ProvideOAuthSite = "https://www.oauth-host.example/OAuth2-MC/OAuth2Init"
                Else
                    QuickBooksOnline.QBOProviderOAuth2.ProvidedDiscoveryUri = "https://developer.api.intuit.com/.well-known/openid_configuration/"
                    QuickBooksOnline.QBOProviderOAuth2.ProvidedBaseURL = "quickbooks.api.intuit.com"
                    QuickBooksOnline.QBOProviderOAuth2.ProvideOAuthSite = "https://www.oauth-host.example/OAuth2-MC/OAuth2Init"
                End If

                If Not ExitApp Then

                    ' The main import/export UI runs from here. Main waits in this call until it
                    ' returns, and the Finally block runs after that.
                    PPImportUIProcess.SelectProcessExport()

                End If

            End If

        Catch ex As Exception
            ' Exceptions that reach this point are only logged at Info level and are not rethrown,
            ' so the process ends normally after cleanup.
            Logger.log.Info("Exception thrown in the main startup.", ex)
        Finally
            ' This runs on every interactive path, whether it succeeded, exited early or threw. It
            ' does not run on the unattended path, which returned earlier.
            PPImportUIProcess.CloseApplication()
        End Try

    End Sub

    ''' <summary>
    ''' My.Settings.Upgrade copies user settings from the previous installed version. The saved
    ''' Upgraded flag makes sure this happens only on the first run of a new version.
    ''' </summary>
    Private Sub UpgradeSettings()
        If Not My.Settings.Upgraded Then
            My.Settings.Upgrade()
            My.Settings.Upgraded = True
            My.Settings.Save()
        End If
    End Sub

    Private Sub MYExceptionHandler(ByVal sender As Object, ByVal e As UnhandledExceptionEventArgs)
        ' DirectCast throws if the thrown object is not an Exception. That failure is caught below
        ' and turned into the "could not recover" message.
        Dim ex As Exception = DirectCast(e.ExceptionObject, Exception)
        Dim message As String = "There was an unhandled exception. Would you like to quit?" + vbCr + vbCr + "Exception:" + vbCr + ex.Message + vbCr + vbCr + "Call Stack:" + vbCr + ex.StackTrace + vbCr + vbCr


        Try
            Logger.log.Error("Unhandled Exception occured in application.", ex)
            ' If the user answers No, the handler just returns. For an AppDomain unhandled
            ' exception the runtime still ends the process afterwards.
            If MessageBox.Show(message, "Unhandled Exception", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation) = DialogResult.Yes Then
                PPImportUIProcess.CloseApplication()
                Application.Exit()
            End If
        Catch ex1 As Exception
            ' This fallback covers a failure while logging or showing the prompt. It closes
            ' without calling CloseApplication.
            MessageBox.Show("Application could not recover.", "Unhandled Exception", MessageBoxButtons.OK)
            Application.Exit()
        End Try
    End Sub

    ''' <summary>
    ''' This handles exceptions raised on the Windows Forms thread. Unlike the AppDomain handler,
    ''' answering No lets the application keep running after the error.
    ''' </summary>
    Private Sub MYThreadHandler(ByVal sender As Object, ByVal e As Threading.ThreadExceptionEventArgs)
        Dim ex As Exception = e.Exception
        Dim message As String = "There was an unhandled exception. Would you like to quit?" + vbCr + vbCr + "Exception:" + vbCr + ex.Message + vbCr + vbCr + "Call Stack:" + vbCr + ex.StackTrace + vbCr + vbCr


        Try
            Logger.log.Error("Unhandled Exception occured in application.", ex)
            If MessageBox.Show(message, "Unhandled Exception", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation) = DialogResult.Yes Then
                PPImportUIProcess.CloseApplication()
                Application.Exit()
            End If
        Catch ex1 As Exception
            MessageBox.Show("Application could not recover.", "Unhandled Exception", MessageBoxButtons.OK)
            Application.Exit()
        End Try
    End Sub

    ''' <summary>
    ''' A static-only wrapper around the Win32 process error mode. The private constructor stops
    ''' instances being created.
    ''' </summary>
    Public NotInheritable Class evretixErrorMode

        <DllImport("kernel32.dll", EntryPoint:="SetErrorMode")>
        Private Shared Function SetErrorMode(ByVal uMode As ErrorModes) As ErrorModes
        End Function

        <DllImport("kernel32.dll", EntryPoint:="GetErrorMode")>
        Private Shared Function GetErrorMode() As ErrorModes
        End Function

        Private Sub New()
        End Sub

        Public Shared Sub SetError()
            ' SetErrorMode replaces the whole mode with this one flag and discards the previous
            ' mode it returns. Critical-error message boxes from the system are then not shown to
            ' the user, and the error goes to the calling code instead.
            SetErrorMode(ErrorModes.SEM_FAILCRITICALERRORS)
        End Sub

        <Flags>
        Public Enum ErrorModes As UInteger
            SYSTEM_DEFAULT = 0UI
            SEM_FAILCRITICALERRORS = 1UI
            SEM_NOALIGNMENTFAULTEXCEPT = 4UI
            SEM_NOGPFAULTERRORBOX = 2UI
            SEM_NOOPENFILEERRORBOX = 32768UI
        End Enum

    End Class
End Module
