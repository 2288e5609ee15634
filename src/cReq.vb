' Base class for the request builders. It gathers the identity and version data that each request
' carries and keeps it in shared fields that each request class inherits. CheckMandatoryData must
' run before a request is built, because it fills in the GUID, its hash and the version.
#Region " Imports declaration "
Imports System.Web.Security


#End Region

Public Class cReq
    Inherits cUtile 'Contains utility component generic
    'Call cTrace : Application log component
    'Call cAppUpdaterException  : Application exeception class


#Region "protected members"
    Protected Shared mvarVersion As Version
    Protected Shared mvarGUID As String
    Protected Shared mvarHashGUID As String
#End Region

#Region "Protected Data"
    Protected Shared mvarCustom As ICustomizer = New cCustomPIMphony
#End Region

    ''' <summary>
    ''' Reads the installation GUID from a current-user registry key named by the customizer,
    ''' creating the key if needed. A missing value gets a new GUID, and a malformed one is
    ''' replaced. In both cases the new GUID is saved back.
    ''' </summary>
    Private Shared Function GetGUID() As String
        Dim oGUID As Guid
        Dim mustcreate As Boolean = True
        Dim GUID As String

        Try


            Dim regKey As Microsoft.Win32.RegistryKey = _
                Microsoft.Win32.Registry.CurrentUser.CreateSubKey(mvarCustom.AppGUIDKey)
            If regKey Is Nothing Then
                Throw New cAppUpdaterException(cAppUpdaterException.DATA_MANDATORY_INCOMPLETE, _
                        "Registry.CurrentUser.CreateSubKey " & mvarCustom.AppGUIDKey)
            End If
            Dim skey As String = CStr(regKey.GetValue(mvarCustom.AppGUIDValue))
            If (Not skey Is Nothing) AndAlso (skey.Length > 0) Then
                Try
                    'Try with given key
                    oGUID = New Guid(skey)
                    mustcreate = False
                Catch ex As FormatException
                    cTrace.TraceError(cAppUpdaterException.DATA_MANDATORY_WRONG_FORMAT_STRING & _
                                "Guid FormatException " & skey)
                    oGUID = System.Guid.NewGuid
                    regKey.SetValue(mvarCustom.AppGUIDValue, oGUID.ToString)
                    regKey.Close()
                    GUID = oGUID.ToString
                    Return GUID

                End Try



            End If
            If mustcreate Then
                oGUID = System.Guid.NewGuid
                regKey.SetValue(mvarCustom.AppGUIDValue, oGUID.ToString)
            End If
            regKey.Close()
            GUID = oGUID.ToString

        Catch ex As Exception
            Throw
        End Try

        Return GUID

    End Function

    Public Shared Function Init() As Boolean

        mvarGUID = GetGUID()
        'Create the HashGUID
        Dim GUIDKeyString As String = mvarGUID + "<HASH_GUID_SALT>"
        ' Stores the MD5 digest of the GUID plus a fixed suffix as hexadecimal text, so the hash
        ' changes only when the stored GUID changes.
        mvarHashGUID = FormsAuthentication.HashPasswordForStoringInConfigFile( _
                           GUIDKeyString, "MD5")

    End Function
    Public Shared Function CheckMandatoryData() As Boolean
        Try
            Init()


            'Version
            mvarCustom.Initialize()

            ' A string such as "1.2.3" parses. Text that is not a version raises FormatException,
            ' which is reported as DATA_MANDATORY_WRONG_FORMAT with the raw string.
            mvarVersion = New Version(mvarCustom.AppVersion)

        Catch ex As System.FormatException
            Throw New cAppUpdaterException(cAppUpdaterException.DATA_MANDATORY_WRONG_FORMAT, _
                                  mvarCustom.AppVersion)

        End Try
    End Function

End Class
