' Reads installation and environment details from the registry and hands them to an updater
' through ICustomizer. Initialize must run first. It reads version, build and operator from the
' machine-wide install key and throws if any is empty. It then rebuilds mvarTab with optional
' values read through the inherited GetValue, which looks in the current-user hive. GetInfo serves
' those strings by the Info_ indices. The shared members work without an instance:
' CustomizationRead loads name and operator fields, and localizer builds one cLocalize on demand
' for the culture taken from the stored language code.
Option Strict On
Option Explicit On 
Imports Microsoft.VisualBasic.Strings
Imports System.IO
Imports Microsoft.Win32
Imports System.Resources
Imports System.Reflection

Public Class cCustomPIMphony
    Inherits cUtile
    Implements ICustomizer

    ' List of application info accessible thru GetInfo
    Public Shared Info_CPUID As Integer = 1
    ''' <summary>
    ''' Keys of mvarTab: GetNoMandatoryInfo stores one string under each index and GetInfo looks it
    ''' up by the same number. They are shared and not read-only, so setting two of them equal would
    ''' make Hashtable.Add throw in GetNoMandatoryInfo.
    ''' </summary>
    Public Shared Info_PBXRelease As Integer = 2
    Public Shared Info_SoftRel As Integer = 3
    Public Shared Info_AppPIM As Integer = 4
    Public Shared Info_AppProfile As Integer = 5
    Public Shared Info_AppLanguage As Integer = 6
    Public Shared Info_Platform As Integer = 7
    Public Shared Info_OSVersion As Integer = 8
    Public Shared Info_AppType As Integer = 9
    Public Shared Info_AppEDN As Integer = 10

    Public Shared SUCCESS_OK As Integer = 0

    'PIMPhony Info keys and values
    Private Const PIMPHONYINFO_KEY As String = "Software\Lormevan\4902\Install"
    ''' <summary>
    ''' Value names read under PIMPHONYINFO_KEY: Initialize requires Version, Build and
    ''' OPERATOR_KEY, and AppProfile reads PRODUCTPROFILE. GUID_KEY and GUID_VALUE are only exposed
    ''' through AppGUIDKey and AppGUIDValue.
    ''' </summary>
    Private Const MAJORMINOR_VALUE As String = "Version"
    Private Const BUILD As String = "Build"
    Private Const GUID_KEY As String = "Software\Lormevan\4902Update"
    Private Const GUID_VALUE As String = "PIMID"
    Private Const OPERATOR_KEY As String = "OPE"
    Private Const PRODUCTPROFILE As String = "ProductProfil"
    Private Const PIMSOFTREL As String = "SoftRel"
    Private Const PIMPHONYPOPUP_KEY As String = "Software\Lormevan\4902\Popup"
    Private Const PIMSELECTNAME_KEY As String = "PIMNameselect"
    Private Const TSP_PROVIDER_KEY As String = "Software\Lormevan\TSpi_CSTA\Provider"
    Private Const IP_EDN As String = "EdnIP"

    'software info
    Public strPIMphonyCompleteName As String
    Public strPIMphonyEditionName As String
    Public strPIMphonyShortName As String
    Public strPIMphonyBasicName As String
    Public strPIMphonyProName As String
    Public strPIMphonyTeamName As String
    Public strPIMphonyCopyright As String

    ' PIMphony software default values
    Private Const STR_DEFAULT_PIMPHONY_CompleteName As String = "Lormevan PIMphony"
    ''' <summary>
    ''' Fallbacks passed to RegistryKey.GetValue in CustomizationRead, returned when a value name is
    ''' absent from an existing key; none applies if the key itself is missing.
    ''' </summary>
    Private Const STR_DEFAULT_PIMPHONY_EditionName As String = ""
    Private Const STR_DEFAULT_PIMPHONY_ShortName As String = "PIMphony"
    Private Const STR_DEFAULT_PIMPHONY_BasicName As String = "Basic"
    Private Const STR_DEFAULT_PIMPHONY_ProName As String = "Pro"
    Private Const STR_DEFAULT_PIMPHONY_TeamName As String = "Team"
    Private Const STR_DEFAULT_PIMPHONY_OperatorName As String = "Lormevan"
    Private Const STR_DEFAULT_PIMPHONY_OperatorPrivatePolicyURL As String = "http://www.lormevan.com/inc/privacy/privacy.jhtml"

    'product software keys and values
    Private Const STR_KEY_PIMPHONY_CompleteName As String = "4902Name"
    Private Const STR_KEY_PIMPHONY_EditionName As String = "4902ExtName"
    Private Const STR_KEY_PIMPHONY_ShortName As String = "4902ShortName"
    Private Const STR_KEY_PIMPHONY_BasicName As String = "BasicName"
    Private Const STR_KEY_PIMPHONY_ProName As String = "ProName"
    Private Const STR_KEY_PIMPHONY_TeamName As String = "TeamName"
    Private Const STR_KEY_PIMPHONY_Copyright As String = "Copyright"
    Private Const STR_KEY_PIMPHONY_OperatorName As String = "OPENAME"
    Private Const STR_KEY_PIMPHONY_OperatorPrivatePolicyURL As String = "OPEPOLICYURL"
    Private Shared mvarCompleteName As String
    Private Shared mvarShortName As String

    Private Shared mvarTitle As String

    ''' <summary>
    ''' Culture used for loading resource strings
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Private Shared theCulture As String

    ''' <summary>
    ''' Index-to-string table behind GetInfo, emptied and refilled by each Initialize call.
    ''' </summary>
    Private mvarTab As Hashtable = New Hashtable
    ''' <summary>
    ''' Set only by a successful Initialize, as Version and Build joined by a dot; Nothing before
    ''' that.
    ''' </summary>
    Private mvarVersion As String
    Private mvarOperator As String

    Public Shared ReadOnly Property AppOperURLPolicy() As String
        Get
            Return mvarOperatorURLPrivatePolicy
        End Get
    End Property

    Public Shared ReadOnly Property AppOperName() As String
        Get
            Return mvarOperatorname
        End Get
    End Property

    Public Shared ReadOnly Property AppDefaultUpdatePath() As String
        Get
            AppDefaultUpdatePath = Path.Combine(Application.StartupPath, "download")
        End Get
    End Property

    Public Shared ReadOnly Property AppNewDefaultUpdatePath() As String
        Get
            ' Recomputed on every read, under the machine-wide common application data folder
            ' rather than the executable's folder.
            AppNewDefaultUpdatePath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "A4902\download")
        End Get
    End Property

    Public Shared ReadOnly Property AppIcon() As System.Drawing.Icon
        Get
            Dim strIconFileName As String
            Try
                ' The assembly named OnlineUpdate gets pimupdate.ico and every other assembly gets
                ' appli.ico, both from the startup folder; a missing file or load error yields
                ' Nothing instead of an exception.
                If (System.Reflection.Assembly.GetExecutingAssembly.GetName().Name() = "OnlineUpdate") Then
                    strIconFileName = Path.Combine(Application.StartupPath, "pimupdate.ico")
                Else
                    strIconFileName = Path.Combine(Application.StartupPath, "appli.ico")
                End If

                If File.Exists(strIconFileName) Then
                    ' A new Icon is built on each read, so each caller receives its own instance
                    ' to dispose.
                    Dim newIcon As New System.Drawing.Icon(strIconFileName)
                    Return newIcon
                Else
                    Return Nothing
                End If
            Catch e As Exception
                Return Nothing
            End Try

        End Get
    End Property


    Public Shared Property AppTitle() As String
        Get
            Return mvarTitle
        End Get
        Set(ByVal Value As String)
            mvarTitle = Value
        End Set
    End Property

    Public Shared ReadOnly Property ShortName() As String
        Get
            Return mvarShortName
        End Get
    End Property

    Public Shared ReadOnly Property CompleteName() As String
        Get
            Return mvarCompleteName
        End Get

    End Property

    'Set the selected culture
    Public Shared Sub SetCulture(ByVal c As String)
        ' InitLocalizer calls AppCulture, which overwrites this field just before building the
        ' localizer, so a culture set here before the first localizer access does not reach it.
        theCulture = c
    End Sub

    ''' <summary>
    ''' Reads from the machine hive into shared fields. A missing key returns silently and leaves
    ''' the fields unchanged; absent value names take the STR_DEFAULT constants, and each result is
    ''' trimmed.
    ''' </summary>
    Public Shared Sub CustomizationRead()
        Dim regkey As RegistryKey
        Try
            regkey = Registry.LocalMachine.OpenSubKey(PIMPHONYINFO_KEY)

            If (regkey Is Nothing) Then
                Return
            End If

            mvarCompleteName = Trim(CStr(regkey.GetValue(STR_KEY_PIMPHONY_CompleteName, STR_DEFAULT_PIMPHONY_CompleteName)))
            mvarShortName = Trim(CStr(regkey.GetValue(STR_KEY_PIMPHONY_ShortName, STR_DEFAULT_PIMPHONY_ShortName)))
            mvarOperatorname = Trim(CStr(regkey.GetValue(STR_KEY_PIMPHONY_OperatorName, STR_DEFAULT_PIMPHONY_OperatorName)))
            mvarOperatorURLPrivatePolicy = Trim(CStr(regkey.GetValue(STR_KEY_PIMPHONY_OperatorPrivatePolicyURL, STR_DEFAULT_PIMPHONY_OperatorPrivatePolicyURL)))
        Catch e As Exception
            ' The trace text includes whichever names were already read, showing how far reading
            ' got; the exception is not rethrown.
            cTrace.TraceError(e, cAppUpdaterException.APP_CUSTOMIZE_STRING & "completename" & mvarCompleteName & ";shortname" & mvarShortName, "")
        End Try
    End Sub

    ''' <summary>
    ''' Returns Nothing for any index GetNoMandatoryInfo did not store, which covers every index
    ''' before Initialize.
    ''' </summary>
    Public Function GetInfo(ByVal infoIndex As Integer) As String Implements ICustomizer.GetInfo
        Try
            If (mvarTab.Contains(infoIndex)) Then


                Return CStr(mvarTab.Item(infoIndex))
            Else
                Return Nothing
            End If

        Catch e As Exception
            cTrace.TraceError(e, cAppUpdaterException.APP_GENERAL_STRING & infoIndex.ToString, "")
            Return Nothing
        End Try
    End Function

    Public Function ReloadInfo() As Integer Implements ICustomizer.ReloadInfo

    End Function

    'lecture des infos operateur
    Public Function Initialize() As Boolean Implements ICustomizer.Initialize
        ' Two phases with different failure rules. Mandatory data comes from the machine hive, and
        ' any gap throws cAppUpdaterException to the caller, leaving mvarVersion and mvarOperator
        ' as they were. Optional data errors from GetNoMandatoryInfo are only traced, so
        ' Initialize completes with mvarTab possibly partly filled.
        Dim regkey As RegistryKey = Nothing
        Dim sMajorMinor As String
        Dim sBuild As String
        Dim sOperator As String
        Try
            regkey = Registry.LocalMachine.OpenSubKey(PIMPHONYINFO_KEY)

            If (regkey Is Nothing) Then
                Throw New cAppUpdaterException(cAppUpdaterException.DATA_MANDATORY_INCOMPLETE, "Registry.LocalMachine.OpenSubKey Software\Lormevan\4902\Install")
            End If

            sMajorMinor = Trim(CStr(regkey.GetValue(MAJORMINOR_VALUE, "")))
            sBuild = Trim(CStr(regkey.GetValue(BUILD, "")))
            sOperator = Trim(CStr(regkey.GetValue(OPERATOR_KEY, "")))


            ' Values are trimmed first, so blank or whitespace-only entries count as missing.
            ' Example: Version "3.1", Build "" and OPE "X" throw with a message ending "3.1;;X".
            If (Len(sMajorMinor) = 0 Or Len(sBuild) = 0 Or Len(sOperator) = 0) Then
                Throw New cAppUpdaterException(cAppUpdaterException.DATA_MANDATORY_INCOMPLETE, "Version(sMajorMinor,sBuild,sOperator) " & sMajorMinor & ";" & sBuild & ";" & sOperator)
            End If

            mvarOperator = sOperator
            ' Example: Version "3.1" and Build "24" give "3.1.24"; the fields change only after
            ' all three checks pass.
            mvarVersion = sMajorMinor & "." & sBuild


        Catch e As Exception
            ' Rethrowing passes the original exception on while Finally still closes the key, and
            ' the optional phase below is skipped.
            Throw
        Finally
            If Not (regkey Is Nothing) Then
                regkey.Close()
            End If
        End Try

        Try
            GetNoMandatoryInfo()
        Catch e As Exception
            cTrace.TraceError(e, cAppUpdaterException.DATA_MANDATORY_INCOMPLETE_STRING, "")
        End Try

    End Function

    ' Localizer tool
    Public Shared ReadOnly Property localizer() As cLocalize
        Get
            ' If the cLocalize constructor fails, the error is swallowed and mlocalizer stays
            ' Nothing. This returns Nothing, and the next access tries again.
            InitLocalizer()
            Return (mlocalizer)
        End Get
    End Property

    Private Sub GetNoMandatoryInfo()
        ' get the C.S. release for the given BCS
        mvarTab.Clear()
        ' Clear must come first because Hashtable.Add throws on an existing key, so a second
        ' Initialize would fail here. If a helper throws, entries added before it remain and later
        ' indices stay absent.
        mvarTab.Add(Info_Platform, Environment.OSVersion.Platform.ToString())
        mvarTab.Add(Info_OSVersion, Environment.OSVersion.Version.ToString())
        mvarTab.Add(Info_AppPIM, AppPIM())
        mvarTab.Add(Info_PBXRelease, GetValue(CS_AOC_AOCPHONE_SETTINGS_KEY, CONFIG_CS_PBXRELEASE_KEY))
        mvarTab.Add(Info_CPUID, AppCPUID())
        mvarTab.Add(Info_SoftRel, AppSoftRel())
        mvarTab.Add(Info_AppProfile, AppProfile())
        mvarTab.Add(Info_AppLanguage, AppLang())
        mvarTab.Add(Info_AppType, AppType())
        mvarTab.Add(Info_AppEDN, AppEDN())
    End Sub

    ''' <summary>
    ''' Keeps GetValue's result when it has at most three characters: "12" is kept, while "1234"
    ''' becomes "". GetValue returns an empty string rather than Nothing on each of its paths, so
    ''' Length needs no null check.
    ''' </summary>
    Private Function AppSoftRel() As String
        Dim mysoftrel As String = GetValue(CS_AOC_AOCPHONE_SETTINGS_KEY, PIMSOFTREL)
        If mysoftrel.Length > 3 Then
            mysoftrel = ""
        End If

        Return mysoftrel
    End Function

    Private Function AppCPUID() As String
        Dim myCPUID As String = ""
        myCPUID = GetValue(CS_AOC_AOCPHONE_SETTINGS_KEY, CONFIG_CS_CPUID_KEY)

        ' Same rule with a limit of eight: an eight-character value is kept, a nine-character one
        ' becomes an empty string.
        If myCPUID.Length > 8 Then
            myCPUID = ""
        End If

        Return myCPUID
    End Function

    ''' <summary>
    ''' Maps the stored selection name to a short lowercase token; anything unrecognised or empty
    ''' gives "none", and the last case passes the stored text through with its capitals.
    ''' </summary>
    Private Function AppPIM() As String
        Dim mypim As String = "none"
        Dim pim As String

        pim = GetValue(PIMPHONYPOPUP_KEY, PIMSELECTNAME_KEY)
        Select Case pim
            Case "ACT!"
                mypim = "act"
            Case "GoldMine"
                mypim = "goldmine"
            Case "Access"
                mypim = "access"
            Case "Personal List"
                mypim = "perslist"
            Case "Outlook"
                mypim = pim
        End Select

        Return mypim
    End Function

    ' like "ipset" or "set"

    Private Function AppType() As String
        Dim myEDN As String = ""
        Try
            myEDN = GetValue(TSP_PROVIDER_KEY, IP_EDN)
            If Len(myEDN) > 0 Then
                AppType = "ipset"
            Else
                AppType = "set"
            End If
        Catch e As Exception
            AppType = ""
        End Try

    End Function

    ''' <summary>
    ''' Codes "0" to "3" map to profile names, and any other value keeps "basic". GetValue reads
    ''' this path from the current-user hive, whereas Initialize opens it under the machine hive.
    ''' </summary>
    Private Function AppProfile() As String
        Dim myprofile As String = "basic"
        Dim profile As String

        Try
            profile = GetValue(PIMPHONYINFO_KEY, PRODUCTPROFILE)
            Select Case profile
                Case "0"
                    myprofile = "basic"
                Case "1"
                    myprofile = "pro"
                Case "2"
                    myprofile = "team"
                Case "3"
                    myprofile = "operator"
            End Select
            Return myprofile
        Catch e As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Resets theCulture to "en-US" before mapping, so an unknown or empty code ends as "en-US"
    ''' while code "0" gives "en-GB". InitLocalizer ignores the return value and uses the shared
    ''' field instead.
    ''' </summary>
    Private Shared Function AppCulture() As String

        theCulture = "en-US"
        Try
            Dim appCode As String
            appCode = GetValue(CS_AOC_AOCPHONE_SETTINGS_KEY, LANG_VALUE_KEY)
            Select Case appCode
                Case "0"
                    theCulture = "en-GB"
                Case "1"
                    theCulture = "fr-FR"
                Case "2"
                    theCulture = "de-DE"
                Case "3"
                    theCulture = "es-ES"
                Case "4"
                    theCulture = "hu-HU"
                Case "5"
                    theCulture = "pl-PL"
                Case "6"
                    theCulture = "cs-CZ"
                Case "7"
                    theCulture = "nl-NL"
                Case "8"
                    theCulture = "it-IT"
                Case "9"
                    theCulture = "en-US"
                Case "10"
                    theCulture = "pt-PT"
                Case "11"
                    theCulture = "ro-RO"
                Case "12"
                    theCulture = "sk-SK"
                Case "13"
                    theCulture = "sl-SI"
                Case "14"
                    theCulture = "fi-FI"
                Case "15"
                    theCulture = "ru-RU"
                Case "16"
                    theCulture = "zh-CN"
                Case "17"
                    theCulture = "el-GR"
                Case "18"
                    theCulture = "zh-HK"
                Case "19"
                    theCulture = "zh-TW"
            End Select
            Return theCulture
        Catch e As Exception
            Return theCulture
        End Try
    End Function

    Private Shared mlocalizer As cLocalize

    ''' <summary>
    ''' AppCulture must run before the constructor because it sets the theCulture argument; while
    ''' mlocalizer is set, later calls do nothing.
    ''' </summary>
    Private Shared Function InitLocalizer() As Boolean


        If mlocalizer Is Nothing Then
            AppCulture()
            Try
                mlocalizer = New cLocalize("label.Resources", theCulture, "res.label")
            Catch e As Exception
            End Try
        End If

    End Function

    Private Function AppEDN() As String
        Return GetValue(CS_AOC_AOCPHONE_SETTINGS_KEY, CURRENT_EDN_VALUE_KEY)
    End Function

    ''' <summary>
    ''' Same codes as AppCulture, but it yields three-letter tags and covers only "0" to "15".
    ''' Example: code "17" gives culture "el-GR" but tag "gbr".
    ''' </summary>
    Private Function AppLang() As String
        Dim mylang As String = "gbr"
        Dim lang As String
        Try
            lang = GetValue(CS_AOC_AOCPHONE_SETTINGS_KEY, LANG_VALUE_KEY)
            Select Case lang
                Case "0"
                    mylang = "gbr"
                Case "1"
                    mylang = "fra"
                Case "2"
                    mylang = "deu"
                Case "3"
                    mylang = "esp"
                Case "4"
                    mylang = "hun"
                Case "5"
                    mylang = "pol"
                Case "6"
                    mylang = "cze"
                Case "7"
                    mylang = "nld"
                Case "8"
                    mylang = "ita"
                Case "9"
                    mylang = "usa"
                Case "10"
                    mylang = "prt"
                Case "11"
                    mylang = "rou"
                Case "12"
                    mylang = "svk"
                Case "13"
                    mylang = "svn"
                Case "14"
                    mylang = "fin"
                Case "15"
                    mylang = "rus"
            End Select
            Return mylang
        Catch e As Exception
            Return ""
        End Try
    End Function

    Public ReadOnly Property AppVersion() As String Implements ICustomizer.AppVersion
        Get
            Return mvarVersion
        End Get
    End Property

    Public ReadOnly Property AppOperator() As String Implements ICustomizer.AppOperator
        Get
            Return mvarOperator
        End Get
    End Property

    Public ReadOnly Property AppGUIDKey() As String Implements ICustomizer.AppGUIDKey
        Get
            Return cCustomPIMphony.GUID_KEY
        End Get
    End Property

    Public ReadOnly Property AppGUIDValue() As String Implements ICustomizer.AppGUIDValue
        Get
            Return cCustomPIMphony.GUID_VALUE
        End Get
    End Property

    ''' <summary>
    ''' Only the exact text "0" returns False; an absent, empty or other value, or an exception,
    ''' returns True.
    ''' </summary>
    Public Shared Function bIsUseCS() As Boolean
        Try
            Dim myCsUse As String = ""
            myCsUse = GetValue(CS_AOC_AOCPHONE_SETTINGS_KEY, CONFIG_CS_USE_KEY)
            If myCsUse = "0" Then
                Return False
            Else
                Return True
            End If
        Catch e As Exception
            Return True
        End Try


    End Function

    Private Shared mvarOperatorname As String

    Private Shared mvarOperatorURLPrivatePolicy As String

    Public Sub New()
        MyBase.New()
    End Sub


End Class
