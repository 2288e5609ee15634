' Exposes the updater's settings as shared members, read from registry values under one settings
' key plus two values from the application configuration file. Most values are re-read on every
' access. The policy choice and the service URL are computed once and then cached in shared fields
' for the life of the process. The Proxy getter also installs the proxy it builds as the
' process-wide default for web requests.
Option Explicit On 

#Region " Imports declaration "
Imports Microsoft.Win32
Imports System.IO
Imports System.Net
Imports System.Configuration
Imports System.Configuration.Assemblies
#End Region

Public Class cConfig
    Inherits cUtile 'Contains the WinAPI declaration and the Registry read and write methods

#Region "Private data"

    ''' <summary>
    ''' Required prefix of a configured service URL. The test runs after lowercasing, so the letter
    ''' case of the stored value does not matter.
    ''' </summary>
    Private Const URLSTART As String = "https"
    Private Shared mvarURL As String
    Private Shared mvarWebInitialized As Boolean
    Private Shared mvarbIsUseCustomizedPolicy As Boolean
    Private Shared mvarbIsConfigured As Boolean
    Private Shared mvarWebServiceDefaultURL As String


#End Region

#Region "Internal data"
    Private Shared mvarbUseDefaultProxy As Boolean = True
    Private Shared mvarproxy As New Net.WebProxy()
    Private Shared mvarCredential As New Net.NetworkCredential()
    ''' <summary>
    ''' Stays 0 until URL is first read, because GetAssemblyConf runs only from WebInit.
    ''' </summary>
    Private Shared mvarWebServiceTimeOut As Long = 0

#End Region


#Region "Available value"

    ''' <summary>
    ''' Check returns UNDEFINED when the setting is empty; any stored number, such as -1 or 0, is
    ''' returned as it is.
    ''' </summary>
    Public Shared ReadOnly UNDEFINED As Integer = -2
    Public Shared ReadOnly NEVER As Integer = -1
    Public Shared ReadOnly MANUAL As Integer = 0

#End Region

#Region " Public functions and property"


    Public Shared ReadOnly Property WebServiceTimeOut() As Long
        Get
            Return mvarWebServiceTimeOut

        End Get
    End Property


    Public Shared Function IsUpdateRequiredByAdmin() As Boolean
        If cUtile.GetValue(CS_AOC_AOCPHONE_SETTINGS_KEY, CONFIG_CS_USER_ONLINEUPDATE_TOBEUPDATED_KEY) = "1" Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Writes into the one shared credential object and returns it. A later call therefore changes
    ''' the user and password seen through references returned earlier.
    ''' </summary>
    Public Shared Function GetCredential(ByVal user As String, ByVal pwd As String) As Net.NetworkCredential
        mvarCredential.UserName = user
        mvarCredential.Password = pwd
        Return mvarCredential

    End Function

    ''' <summary>
    ''' Reads the user-state flag only on the first call. Later calls return the cached answer even
    ''' if the registry changes, because nothing shown resets mvarbIsConfigured.
    ''' </summary>
    Private Shared Function IsUseCustomizedPolicy() As Boolean

        If mvarbIsConfigured = False Then
            If cUtile.GetValue(CS_AOC_AOCPHONE_SETTINGS_KEY, CONFIG_CS_USER_STATE) = "1" Then
                mvarbIsUseCustomizedPolicy = True

            Else
                mvarbIsUseCustomizedPolicy = False
            End If
            mvarbIsConfigured = True
        End If
        Return mvarbIsUseCustomizedPolicy
    End Function

    Public Shared ReadOnly Property IsUpdateByWeb() As Boolean

        Get
            Return True
        End Get

    End Property

    ''' <summary>
    ''' The cached policy choice picks the per-user or the global value, and only the exact string
    ''' "1" yields True.
    ''' </summary>
    Public Shared ReadOnly Property AutoInstall() As Boolean
        Get
            Dim value As String
            If IsUseCustomizedPolicy() Then
                value = cUtile.GetValue(CS_AOC_AOCPHONE_SETTINGS_KEY, CONFIG_CS_USER_ONLINEUPDATE_AUTO_KEY)
            Else
                value = cUtile.GetValue(CS_AOC_AOCPHONE_SETTINGS_KEY, CONFIG_CS_GLOBAL_ONLINEUPDATE_AUTO)
            End If

            If value = "1" Then
                Return True
            End If

            Return False

        End Get
    End Property

    Public Shared ReadOnly Property Enable() As Boolean
        Get
            If cUtile.GetValue(CS_AOC_AOCPHONE_SETTINGS_KEY, CONFIG_CS_GLOBAL_ONLINEUPDATE_ENABLED_KEY) = "1" Then
                Return True
            End If
            Return False

        End Get
    End Property

    ''' <summary>
    ''' The chosen value goes through CInt, so "-1" yields NEVER and "0" yields MANUAL. Text that is
    ''' not a number makes CInt throw.
    ''' </summary>
    Public Shared ReadOnly Property Check() As Integer
        Get
            Dim value As String

            If IsUseCustomizedPolicy() Then
                value = cUtile.GetValue(CS_AOC_AOCPHONE_SETTINGS_KEY, CONFIG_CS_USER_ONLINEUPDATE_CHECK_KEY)
            Else
                value = cUtile.GetValue(CS_AOC_AOCPHONE_SETTINGS_KEY, CONFIG_CS_GLOBAL_ONLINEUPDATE_CHECK)

            End If
            If value.Length > 0 Then
                Return CInt(value)
            End If
            Return UNDEFINED

        End Get
    End Property

    Public Shared ReadOnly Property Proxy() As Net.WebProxy

        Get
            Dim port, ipAddr As String

            ' Reset on every read so that the registry decides each time. Only an explicit "0"
            ' disables the system default proxy; a missing value keeps it.
            mvarbUseDefaultProxy = True

            If cUtile.GetValue(CS_AOC_AOCPHONE_SETTINGS_KEY, CONFIG_ONLINEUPDATE_USEDEFAULTPROXY_KEY) = "0" Then
                mvarbUseDefaultProxy = False
            End If
            If (mvarbUseDefaultProxy = True) Then
                Return System.Net.WebProxy.GetDefaultProxy()

            End If

            port = cUtile.GetValue(CS_AOC_AOCPHONE_SETTINGS_KEY, CONFIG_ONLINEUPDATE_PROXY_PORT_KEY)
            ipAddr = cUtile.GetValue(CS_AOC_AOCPHONE_SETTINGS_KEY, CONFIG_ONLINEUPDATE_PROXY_KEY)

            ' With no address stored, Address is cleared and that address-less proxy is still
            ' installed globally below.
            If ipAddr.Length <= 0 Then
                mvarproxy.Address = Nothing
            Else

                Try
                    Dim uri As Uri
                    Dim UriBuilder As UriBuilder
                    ' For example, address "proxy" with port "8080" builds an http URI for host
                    ' proxy on port 8080. A non-numeric port makes CInt throw into the general
                    ' catch.
                    If port.Length > 0 Then
                        UriBuilder = New UriBuilder("http", ipAddr, CInt(port))
                    Else
                        UriBuilder = New UriBuilder("http", ipAddr)
                    End If


                    uri = UriBuilder.Uri

                    If uri Is Nothing Then
                        Throw New cAppUpdaterException(cAppUpdaterException.NET_PROXY_INVALID_URL, ipAddr)
                    End If

                    ' A host name must resolve through DNS before it is accepted; IP literals skip
                    ' the lookup. The returned entry is discarded.
                    If uri.HostNameType = UriHostNameType.Dns Then
                        Try
                            Dim DNS_Entry As IPHostEntry = Dns.GetHostByName(uri.Host)
                        Catch ex As Exception
                            Throw New cAppUpdaterException(cAppUpdaterException.NET_PROXY_INVALID_URL, ipAddr)
                        End Try
                    End If

                    mvarproxy.Address = uri

                Catch ex As ArgumentOutOfRangeException
                    ' UriBuilder raises this for an out-of-range port, and the detail then holds
                    ' only the address.
                    Throw New cAppUpdaterException(cAppUpdaterException.NET_PROXY_INVALID_URL, ipAddr)
                Catch ex As Exception
                    ' This also catches the cAppUpdaterExceptions thrown inside the Try. Those
                    ' reach the caller with their detail rewritten as address:port.
                    Throw New cAppUpdaterException(cAppUpdaterException.NET_PROXY_INVALID_URL, ipAddr & ":" & port)
                End Try
            End If
            ' Every later WebRequest in the process uses this proxy unless it sets its own.
            Net.GlobalProxySelection.Select = mvarproxy

            Return mvarproxy
        End Get

    End Property

    Public Shared Property UpdatesDirectory() As String
        Get
            'Load the update directory path in registry....
            Return cUtile.GetValue(CS_AOC_AOCPHONE_SETTINGS_KEY, CONFIG_ONLINEUPDATE_UPDATEDIR_KEY)
        End Get
        Set(ByVal Value As String)
            cUtile.SetValue(CS_AOC_AOCPHONE_SETTINGS_KEY, CONFIG_ONLINEUPDATE_UPDATEDIR_KEY, Value)

        End Set
    End Property

    ''' <summary>
    ''' Its body runs only once per process. Callers read mvarURL, not the return value.
    ''' </summary>
    Private Shared Function WebInit() As Integer
        Dim uri As Uri

        If mvarWebInitialized = False Then
            Call GetAssemblyConf()
            mvarURL = cUtile.GetValue(CS_AOC_AOCPHONE_SETTINGS_KEY, CONFIG_CS_ONLINEUPDATE_URL_KEY)
            ' The lowercased text is what URL returns, so any capital letters in the stored value
            ' are lost.
            mvarURL = mvarURL.ToLower()

            ' The WebServiceURL app setting is used when the registry URL is empty, does not start
            ' with https, or fails to parse as a Uri.
            If mvarURL.Length <= 0 Then
                mvarURL = mvarWebServiceDefaultURL
            Else
                If mvarURL.StartsWith(URLSTART) = True Then
                    Try
                        uri = New Uri(mvarURL)
                    Catch ex As UriFormatException
                        mvarURL = mvarWebServiceDefaultURL
                    End Try

                Else
                    mvarURL = mvarWebServiceDefaultURL
                End If
            End If
            mvarWebInitialized = True
        End If

    End Function

    Private Shared Sub GetAssemblyConf()

        Try
            ' The default URL is read first, so a timeout that fails to convert leaves it set.
            mvarWebServiceDefaultURL = System.Configuration.ConfigurationSettings.AppSettings("WebServiceURL")
            mvarWebServiceTimeOut = CLng(System.Configuration.ConfigurationSettings.AppSettings("WebServiceTimeOut"))
        Catch ex As Exception
            mvarWebServiceTimeOut = 0
        End Try

    End Sub

    Public Shared ReadOnly Property URL() As String
        Get
            Call WebInit()
            Return mvarURL

        End Get
    End Property

#End Region

End Class
