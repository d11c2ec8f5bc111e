' A SOAP client proxy for a remote HasMessages operation, which takes a business id and a software
' key and returns an integer. Calls go through the SoapHttpClientProtocol base class. The
' synchronous call returns the first element of the result array. The async path starts
' InvokeAsync with a callback that wraps the outcome in HasMessagesCompletedEventArgs and raises
' HasMessagesCompleted. The constructor reads the endpoint from application settings. Url and
' UseDefaultCredentials are shadowed so that credentials switched on automatically for a localhost
' endpoint are switched off again when the URL moves elsewhere, unless the caller set them.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace WS_Messages
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="WS_MessagesSoap", [Namespace]:="http://tempuri.org/")>  _
    Public Class WS_Messages
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        Private HasMessagesOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' True when the credential choice should stay put: the caller set UseDefaultCredentials,
        ''' or the endpoint was not local at construction. The Url setter only revokes credentials
        ''' while this is False.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        Public Sub New()
            MyBase.New
            Me.Url = My.MySettings.Default.MessageClass_WS_Messages_WS_Messages
            ' Example: a localhost URL on port 8080 counts as local (port 1024 or higher, host
            ' localhost), so default credentials are enabled automatically without being marked
            ' explicit.
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                Me.UseDefaultCredentials = true
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' Credentials are dropped only when moving from an automatically credentialed
                ' local endpoint to a non-local one. The test reads the old MyBase.Url, so it must
                ' run before the assignment below.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    MyBase.UseDefaultCredentials = false
                End If
                MyBase.Url = value
            End Set
        End Property
        
        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                MyBase.UseDefaultCredentials = value
                ' Any explicit assignment, even False, pins the choice so that later Url changes
                ' leave it alone.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        Public Event HasMessagesCompleted As HasMessagesCompletedEventHandler
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/HasMessages", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function HasMessages(ByVal businessid As Integer, ByVal softwarekey As String) As Integer
            ' Arguments are passed by position in parameter order, and results(0) holds the
            ' returned integer.
            Dim results() As Object = Me.Invoke("HasMessages", New Object() {businessid, softwarekey})
            Return CType(results(0),Integer)
        End Function
        
        Public Overloads Sub HasMessagesAsync(ByVal businessid As Integer, ByVal softwarekey As String)
            Me.HasMessagesAsync(businessid, softwarekey, Nothing)
        End Sub
        
        Public Overloads Sub HasMessagesAsync(ByVal businessid As Integer, ByVal softwarekey As String, ByVal userState As Object)
            ' The delegate is created on first use and then reused for every async call on this
            ' instance.
            If (Me.HasMessagesOperationCompleted Is Nothing) Then
                Me.HasMessagesOperationCompleted = AddressOf Me.OnHasMessagesOperationCompleted
            End If
            Me.InvokeAsync("HasMessages", New Object() {businessid, softwarekey}, Me.HasMessagesOperationCompleted, userState)
        End Sub
        
        Private Sub OnHasMessagesOperationCompleted(ByVal arg As Object)
            ' With no subscribers the completion is discarded, including any error it carries.
            If (Not (Me.HasMessagesCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent HasMessagesCompleted(Me, New HasMessagesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' Null or empty input returns False. Any other string must parse as an absolute URI, or
        ''' the Uri constructor throws.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            Dim wsUri As System.Uri = New System.Uri(url)
            ' Both conditions are required, so localhost on port 80 is not treated as local. The
            ' host comparison ignores case.
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class HasMessagesCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As Integer
            Get
                ' Throws instead of returning a value when the call failed or was cancelled.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),Integer)
            End Get
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0")>  _
    Public Delegate Sub HasMessagesCompletedEventHandler(ByVal sender As Object, ByVal e As HasMessagesCompletedEventArgs)
    
End Namespace
