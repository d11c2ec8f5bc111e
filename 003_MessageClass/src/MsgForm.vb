' Shows a business's message list in an embedded WebView2 browser by posting form-encoded
' identifiers to a page under the configured branding URL. The constructor reads the branding
' configuration and builds the target URL. ShowDialog and Show each build the POST body, get or
' create a browser environment, and navigate. Both depend on _ficonfig and _URL having been set in
' the constructor.
Imports Microsoft.Web.WebView2.Core
Imports System.Windows.Forms
Imports System.ComponentModel
Imports VelvoTix.CommonClasses

Public Class MsgForm
    Private _URL As String
    Private _BusinessID As Integer
    Private _ficonfig As Configuration.FIBrandingConfig
    Private _SoftwareKey As String

    Public Sub New(ByVal businessid As Integer, ByVal softwarekey As String)

        ' This call is required by the designer.
        InitializeComponent()
        InitializeConfig(businessid, softwarekey)
        ' Add any initialization after the InitializeComponent() call.

    End Sub
    Private Sub InitializeConfig(ByVal businessid As Integer, ByVal softwarekey As String)
        ' Branding settings are read from the application's folder; the base URL and FSPID sent in
        ' each request come from here.
        _ficonfig = Configuration.ReadFIBrandingConfigFromFile(My.Application.Info.DirectoryPath)
        _BusinessID = businessid
        _SoftwareKey = softwarekey
        ' The path is appended as is, so a FI_CS_URL ending in a slash yields a double slash
        ' before Messages.
        _URL = _ficonfig.FI_CS_URL & "/Messages/ViewMsgList.aspx"
    End Sub
    Private Sub btnClose_Click(sender As System.Object, e As System.EventArgs) Handles btnClose.Click
        ' Hiding instead of closing keeps the instance the caller holds usable and lets ShowDialog
        ' return.
        Me.Hide()
    End Sub
    Public Overloads Sub ShowDialog()
        LoadMessages()
        ' The page loads while the dialog's message loop runs; the base ShowDialog blocks until the window is hidden.
        MyBase.ShowDialog()
    End Sub
    ''' <summary>
    ''' As an Async Sub, this returns to the caller at its first Await, so the dialog opens while
    ''' navigation is still pending.
    ''' </summary>
    Private Async Sub LoadMessages()
        Dim data As New Dictionary(Of String, String)

        data.Add("FSPID", _ficonfig.FSPID.ToString)
        data.Add("BusinessID", _BusinessID.ToString)
        data.Add("SoftwareKey", _SoftwareKey)

        ' Keys and values are percent-encoded and Nothing becomes empty; for example, a
        ' SoftwareKey of "a&b" is sent as SoftwareKey=a%26b.
        Dim postData As String = String.Join("&", data.Select(Function(kv) Uri.EscapeDataString(kv.Key) & "=" & Uri.EscapeDataString(If(kv.Value, ""))))
        Dim postStream As New System.IO.MemoryStream(System.Text.Encoding.UTF8.GetBytes(postData))

        Dim UserDataFolder As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) &
                         "\Northwind Software"
        Dim _env As CoreWebView2Environment
        ' On later openings the control already has a browser, and its own environment is reused
        ' for EnsureCoreWebView2Async.
        If wbvMessage.CoreWebView2 IsNot Nothing Then
            _env = wbvMessage.CoreWebView2.Environment
        Else
            ' On first use, a new environment is created with the default browser runtime and a
            ' user data folder under roaming application data.
            _env = Await CoreWebView2Environment.CreateAsync(Nothing, UserDataFolder)
        End If

        Dim request As CoreWebView2WebResourceRequest = _env.CreateWebResourceRequest(
             _URL, "POST", postStream, "Content-Type: application/x-www-form-urlencoded")

        ' The request is made from the environment, so it can be built before the control is
        ' initialised here.
        Await wbvMessage.EnsureCoreWebView2Async(_env)
        ' Browser keyboard shortcuts and the right-click menu are turned off inside the page.
        wbvMessage.CoreWebView2.Settings.AreBrowserAcceleratorKeysEnabled = False
        wbvMessage.CoreWebView2.Settings.AreDefaultContextMenusEnabled = False
        wbvMessage.CoreWebView2.NavigateWithWebResourceRequest(request)
    End Sub
    ''' <summary>
    ''' Same steps as LoadMessages, but the modeless window appears only after navigation has
    ''' started, because the browser setup is awaited first.
    ''' </summary>
    Public Async Overloads Sub Show()
        Dim data As New Dictionary(Of String, String)

        data.Add("FSPID", _ficonfig.FSPID.ToString)
        data.Add("BusinessID", _BusinessID.ToString)
        data.Add("SoftwareKey", _SoftwareKey)

        Dim postData As String = String.Join("&", data.Select(Function(kv) Uri.EscapeDataString(kv.Key) & "=" & Uri.EscapeDataString(If(kv.Value, ""))))
        Dim postStream As New System.IO.MemoryStream(System.Text.Encoding.UTF8.GetBytes(postData))

        Dim UserDataFolder As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) &
                         "\Northwind Software"
        Dim _env As CoreWebView2Environment
        If wbvMessage.CoreWebView2 IsNot Nothing Then
            _env = wbvMessage.CoreWebView2.Environment
        Else
            _env = Await CoreWebView2Environment.CreateAsync(Nothing, UserDataFolder)
        End If

        Dim request As CoreWebView2WebResourceRequest = _env.CreateWebResourceRequest(
             _URL, "POST", postStream, "Content-Type: application/x-www-form-urlencoded")

        Await wbvMessage.EnsureCoreWebView2Async(_env)
        wbvMessage.CoreWebView2.Settings.AreBrowserAcceleratorKeysEnabled = False
        wbvMessage.CoreWebView2.Settings.AreDefaultContextMenusEnabled = False
        wbvMessage.CoreWebView2.NavigateWithWebResourceRequest(request)
        MyBase.Show()
    End Sub
End Class
