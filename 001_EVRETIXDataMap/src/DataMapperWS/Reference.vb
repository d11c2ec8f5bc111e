Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace DataMapperWS

    ''' <summary>
    ''' Proxy of the vendor's registration web service (SOAP 1.1, document/literal). Its address is the
    ''' setting EVRETIX_DataMap_DataMapperWS_WS_Registration.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="WS_RegistrationSoap", [Namespace]:="http://tempuri.org/")>  _
    Public Class WS_Registration
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol

        Public Sub New()
            MyBase.New
            Me.Url = My.MySettings.Default.EVRETIX_DataMap_DataMapperWS_WS_Registration
        End Sub

        ''' <summary>One entry per map file of the key's subscription, True while that file is subscribed.</summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/GetSubscriptions", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetSubscriptions(ByVal softwarekey As String) As Boolean()
            Dim results() As Object = Me.Invoke("GetSubscriptions", New Object() {softwarekey})
            Return CType(results(0),Boolean())
        End Function
    End Class

End Namespace
