''' <summary>
''' Holds the names of the settings values read and written under one settings path, along with
''' default ports, scheme names and text on/off flags. The path in CS_AOC_AOCPHONE_SETTINGS_KEY is
''' relative, and modMain opens it under the current-user registry hive when it deletes the
''' last-update value. modMain passes the same path with the last-update value names to cUtile to
''' record and read when updates were last checked. The other constants are value names or defaults
''' kept in one place so that each lookup uses the same text.
''' </summary>
Module modAocCs
    ' Key of the CS parameters
    Public Const CS_AOC_AOCPHONE_SETTINGS_KEY As String = "Software\Lormevan\4902\AOCPhone\Settings"
    ''' <summary>
    ''' Value names for the connection settings: use flag, login, address, port, timeout,
    ''' notification target and HTTPS choice.
    ''' </summary>
    Public Const CONFIG_CS_USE_KEY As String = "CSUse"
    Public Const CONFIG_CS_LOGIN_KEY As String = "CSLogin"
    Public Const CONFIG_CS_MBPKEY_KEY As String = "MBPKEY"
    Public Const CONFIG_CS_CHECK_MBPKEY_KEY As String = "RMBKEY"
    Public Const CONFIG_CS_IP_ADDRESS As String = "CSIpAddress"
    Public Const CONFIG_CS_PORT As String = "CSPort"
    Public Const CONFIG_CS_TIMEOUT As String = "CSTimeOut"
    Public Const CONFIG_CS_NOTIF_MAIL_ADDRESS As String = "CSNotifMailAddress"
    Public Const CONFIG_CS_NOTIF_FLAG As String = "CSNotifFlag"
    Public Const CONFIG_CS_HTTPS As String = "CSHttps"
    Public Const CONFIG_CS_SUPERVISION_PORT As String = "CSSupervPort"

    ''' <summary>
    ''' The default supervision port is typed Long and written in hexadecimal, while the HTTP and
    ''' HTTPS defaults below are strings.
    ''' </summary>
    Public Const DEFAULT_CS_SUPERVPORT_VALUE As Long = &H22BE

    ''' <summary>
    ''' Port defaults are kept as text, with an alternate HTTPS port beside the standard 443 and 80.
    ''' </summary>
    Public Const DEFAULT_CS_HTTPS_PORT As String = "443"
    Public Const DEFAULT_CS_HTTP_PORT As String = "80"
    Public Const DEFAULT_CS_HTTPS_PORT_ALTERNATE As String = "30443"

    ''' <summary>
    ''' Scheme names only, with no "://" separator.
    ''' </summary>
    Public Const DEFAULT_CS_HTTP As String = "http"
    Public Const DEFAULT_CS_HTTPS As String = "https"

    ''' <summary>
    ''' Global online-update settings use "CSGlob" names and per-user settings use "CSUser" names,
    ''' so each option can be set at both levels.
    ''' </summary>
    Public Const CONFIG_CS_ONLINEUPDATE_URL_KEY As String = "CSOnlineUpdateURL"
    Public Const CONFIG_CS_GLOBAL_ONLINEUPDATE_ENABLED_KEY As String = "CSGlobOnlineUpdateEnabled"
    Public Const CONFIG_CS_GLOBAL_ONLINEUPDATE_BYUSER_KEY As String = "CSGlobOnlineUpdateByUser"

    Public Const CONFIG_CS_GLOBAL_VMAIL_NOTIF_OPTION As String = "CSGlobVMailNotificationOption"

    Public Const CONFIG_CS_VOIP_BOARD_ADDRESS As String = "CSVoIPBoardAddress"

    ''' <summary>
    ''' These two value names begin with "CSGlog", not "CSGlob", so any lookup must use this exact
    ''' text.
    ''' </summary>
    Public Const CONFIG_CS_GLOBAL_ONLINEUPDATE_CHECK As String = "CSGlogOnlineUpdateKey"
    Public Const CONFIG_CS_GLOBAL_ONLINEUPDATE_AUTO As String = "CSGlogOnlineUpdateAuto"

    Public Const CONFIG_CS_USER_ONLINEUPDATE_ENABLED_KEY As String = "CSUserOnlineUpdateEnabled"
    Public Const CONFIG_CS_USER_ONLINEUPDATE_BYUSER_KEY As String = "CSUserOnlineUpdateByUser"

    Public Const CONFIG_CS_USER_ONLINEUPDATE_CHECK_KEY As String = "CSUserOnlineUpdateCheck"
    Public Const CONFIG_CS_USER_ONLINEUPDATE_AUTO_KEY As String = "CSUserOnlineUpdateAuto"

    ''' <summary>
    ''' Per-user value name marking that an update is waiting to be applied.
    ''' </summary>
    Public Const CONFIG_CS_USER_ONLINEUPDATE_TOBEUPDATED_KEY As String = "CSUserOnlineUpdateToBeUpdated"
    ' FIN des cle

    'Key for downloaded update repository
    Public Const CONFIG_ONLINEUPDATE_UPDATEDIR_KEY As String = "OnlineUpdateUpdateDir"
    'Key for proxy
    Public Const CONFIG_ONLINEUPDATE_PROXY_KEY As String = "OnlineUpdateProxyIpAddr"
    ''' <summary>
    ''' Proxy address, port, default-proxy choice, remember flag and credentials used when
    ''' downloading updates.
    ''' </summary>
    Public Const CONFIG_ONLINEUPDATE_PROXY_PORT_KEY As String = "OnlineUpdateProxyPort"
    Public Const CONFIG_ONLINEUPDATE_USEDEFAULTPROXY_KEY As String = "OnlineUpdateUseDefaultProxy"
    Public Const CONFIG_ONLINEUPDATE_PROXY_REMIND_KEY As String = "OnlineUpdateProxyRemind"
    Public Const CONFIG_ONLINEUPDATE_PROXY_USER_KEY As String = "OnlineUpdateProxyUser"
    Public Const CONFIG_ONLINEUPDATE_PROXY_MDP_KEY As String = "OnlineUpdateProxyMPD"

    Public Const CONFIG_ONLINEUPDATE_MOREINFO_KEY As String = "OnlineUpdateMoreInfo"

    ''' <summary>
    ''' Value name for the language setting.
    ''' </summary>
    Public Const LANG_VALUE_KEY As String = "lang"
    'clé pour EDN
    Public Const CURRENT_EDN_VALUE_KEY As String = "CurrentEDN"

    ''' <summary>
    ''' Value names for the site description and user profile: switch release, CPU id, customer
    ''' contact details, user identity, set type, mail and voice-mail notification, phone type,
    ''' profile, topology, MAC address and state.
    ''' </summary>
    Public Const CONFIG_CS_PBXRELEASE_KEY As String = "CSPBXRelease"
    Public Const CONFIG_CS_CPUID_KEY As String = "CSCPUID"
    Public Const CONFIG_CS_CUSTOMER_NAME_KEY As String = "CSCustomerName"
    Public Const CONFIG_CS_CUSTOMER_ADDRESS As String = "CSCustomerAddress"
    Public Const CONFIG_CS_CUSTOMER_PERSON As String = "CSCustomerPerson"
    Public Const CONFIG_CS_CUSTOMER_PHONE As String = "CSCustomerPhone"
    Public Const CONFIG_CS_CUSTOMER_FAX As String = "CSCustomerFax"
    Public Const CONFIG_CS_USERNAME_KEY As String = "CSUserName"
    Public Const CONFIG_CS_USERFIRSTNAME_KEY As String = "CSUserFirstName"
    Public Const CONFIG_CS_USER_SET_TYPE As String = "CSUserSetType"
    Public Const CONFIG_CS_USER_EMAIL_ADDRESS As String = "CSUserEmailAddress"
    Public Const CONFIG_CS_USER_EMAIL_NOTIF_ADDRESS As String = "CSUserEmailNotifAddress"
    Public Const CONFIG_CS_USER_VMAIL_NOTIF_OPTION As String = "CSUserVmailNotifOption"
    Public Const CONFIG_CS_USER_PIMPHONY_TYPE As String = "CSUserPIMphonyType"
    Public Const CONFIG_CS_USER_PIMPHONY_PROFIL As String = "CSUserPIMphonyProfil"
    Public Const CONFIG_CS_USER_PIMPHONY_TOPOLOGY As String = "CSUserPIMphonyTopology"
    Public Const CONFIG_CS_USER_MAC_ADDRESS As String = "CSUserMacAddress"
    Public Const CONFIG_CS_USER_STATE As String = "CSUserState"

    ''' <summary>
    ''' Text flags for on and off, stored as "1" and "0".
    ''' </summary>
    Public Const CS_ENABLE_CS As String = "1"
    Public Const CS_DISABLE_CS As String = "0"

    Public Const ONLINEUPDATE_STATE_UPDATED As String = "CSOnlineUpdateUpdated"
    Public Const REGISTERUSERFIRST As String = "RegisterUserFirst"

    ''' <summary>
    ''' LASTUPDATE holds DateTime.ToFileTime as a decimal string and is what the scheduler in
    ''' modMain parses back with FromFileTime. LASTUPDATEDISPLAY holds the same moment as dd/MM/yyyy
    ''' text and is only ever written.
    ''' </summary>
    Public Const CONFIG_ONLINEUPDATE_LASTUPDATE As String = "OnlineUpdateLastUpdate"
    Public Const CONFIG_ONLINEUPDATE_LASTUPDATEDISPLAY As String = "OnlineUpdateLastUpdateDisplay"
End Module
