' Calls a remote SOAP web service that has three operations, each taking one XML request string
' and returning one XML response string. The class derives from SoapHttpClientProtocol, which
' serializes the argument, posts it to Url and deserializes the reply. Each operation comes as a
' blocking call and as a Begin/End pair for asynchronous use. The End method must receive the
' IAsyncResult returned by the matching Begin. The endpoint is fixed when the object is built,
' from application configuration when present.
Option Strict Off
Option Explicit On 

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols

Namespace WebRef

    ''' <summary>
    ''' The binding name and namespace qualify the SOAP actions and element names below, so they
    ''' must match what the service expects.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(), _
     System.ComponentModel.DesignerCategoryAttribute("code"), _
     System.Web.Services.WebServiceBindingAttribute(Name:="UpdateServicesSoap", [Namespace]:="http://updateserver.lormevan.example/UpdateServices/")> _
    Public Class UpdateServices
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol

        Public Sub New()
            MyBase.New()
            ' When the key is absent from the configuration file, AppSettings yields Nothing and
            ' the built-in endpoint is used. A key that is present but empty still takes the first
            ' branch.
            Dim urlSetting As String = System.Configuration.ConfigurationSettings.AppSettings("OnlineUpdate.WebRef.UpdateServices")
            If (Not (urlSetting) Is Nothing) Then
                Me.Url = (urlSetting & "")
            Else
                Me.Url = "http://updateserver.example/UpdateServices.asmx"
            End If
        End Sub

        ''' <summary>
        ''' Document/literal wrapped means the argument travels as a child element named after the
        ''' parameter, inside a wrapper element named after the operation.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://updateserver.lormevan.example/UpdateServices/CheckForUpdate", RequestNamespace:="http://updateserver.lormevan.example/UpdateServices/", ResponseNamespace:="http://updateserver.lormevan.example/UpdateServices/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
        Public Function CheckForUpdate(ByVal p_InputXML As String) As String
            ' Invoke returns the deserialized out values with the return value first, so element 0
            ' is the response XML.
            Dim results() As Object = Me.Invoke("CheckForUpdate", New Object() {p_InputXML})
            Return CType(results(0), String)
        End Function

        ''' <summary>
        ''' Starts the same call without blocking. The callback runs when the reply arrives, and
        ''' asyncState is handed back through the IAsyncResult.
        ''' </summary>
        Public Function BeginCheckForUpdate(ByVal p_InputXML As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("CheckForUpdate", New Object() {p_InputXML}, callback, asyncState)
        End Function

        Public Function EndCheckForUpdate(ByVal asyncResult As System.IAsyncResult) As String
            ' EndInvoke waits if the call is still running, and it rethrows any SOAP or network
            ' failure here rather than in the Begin call.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0), String)
        End Function

        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://updateserver.lormevan.example/UpdateServices/DownloadComplete", RequestNamespace:="http://updateserver.lormevan.example/UpdateServices/", ResponseNamespace:="http://updateserver.lormevan.example/UpdateServices/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
        Public Function DownloadComplete(ByVal p_InputXML As String) As String
            Dim results() As Object = Me.Invoke("DownloadComplete", New Object() {p_InputXML})
            Return CType(results(0), String)
        End Function

        Public Function BeginDownloadComplete(ByVal p_InputXML As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("DownloadComplete", New Object() {p_InputXML}, callback, asyncState)
        End Function

        Public Function EndDownloadComplete(ByVal asyncResult As System.IAsyncResult) As String
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0), String)
        End Function

        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://updateserver.lormevan.example/UpdateServices/RegisterUser", RequestNamespace:="http://updateserver.lormevan.example/UpdateServices/", ResponseNamespace:="http://updateserver.lormevan.example/UpdateServices/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)> _
        Public Function RegisterUser(ByVal p_InputXML As String) As String
            Dim results() As Object = Me.Invoke("RegisterUser", New Object() {p_InputXML})
            Return CType(results(0), String)
        End Function

        Public Function BeginRegisterUser(ByVal p_InputXML As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("RegisterUser", New Object() {p_InputXML}, callback, asyncState)
        End Function

        Public Function EndRegisterUser(ByVal asyncResult As System.IAsyncResult) As String
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0), String)
        End Function

    End Class

End Namespace
