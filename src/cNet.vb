' Prepares a web-service client for the updater from settings kept in shared fields. Callers set
' myURL, myProxy, myCredential and myReqTimeOut before a subclass calls InitWebService, which
' copies them into the client each time it runs.
Option Strict On
Option Explicit On 
Imports System.Net

'Classe implémentant les comportements propres à WebClientProtocol et HttpWebClientProtocol
Public Class cNet

    Public Shared myProxy As WebProxy
    Public Shared myURL As String
    Public Shared myCredential As NetworkCredential
    ''' <summary>
    ''' Milliseconds: 180000 gives a three-minute request timeout.
    ''' </summary>
    Public Shared myReqTimeOut As Integer = 180000
    Protected Const HTTP_USER_AGENT_NAME As String = "OnlineUpdate"
    'creation de l'objet communiquant avec le web service
    Protected mvarUpdateServicesObj As WebRef.UpdateServices = New WebRef.UpdateServices
    Private mvarCertificate As cCertificate = New cCertificate


    ''' <summary>
    ''' Also replaces the ServicePointManager certificate policy, which applies to the whole
    ''' process, not just this client.
    ''' </summary>
    Protected Sub InitWebService()
        Try
            ' Description of the policy
            System.Net.ServicePointManager.CertificatePolicy = mvarCertificate
            mvarUpdateServicesObj.Url = myURL

            cTrace.TraceInfo("InitWebService URL : " & mvarUpdateServicesObj.Url)

            ' Definition of the proxy (address, authentication if necessary)
            If Not myProxy Is Nothing Then
                cTrace.TraceInfo("InitWebService set Proxy")
                If Not myProxy.Address Is Nothing Then
                    cTrace.TraceInfo("InitWebService Proxy Address" & myProxy.Address.ToString)
                End If
                mvarUpdateServicesObj.Proxy = myProxy
            End If

            If Not myCredential Is Nothing Then
                cTrace.TraceInfo("InitWebService Proxy.Credentials")
                mvarUpdateServicesObj.Proxy.Credentials = myCredential
            End If
            mvarUpdateServicesObj.UserAgent = HTTP_USER_AGENT_NAME
            mvarUpdateServicesObj.Timeout = myReqTimeOut

        Catch e As UriFormatException
            Throw New cAppUpdaterException(cAppUpdaterException.NET_INVALID_URL, myURL)
        End Try
    End Sub


End Class
