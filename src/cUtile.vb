' Shared registry helpers on the current-user hive, plus a check for a second running copy of the
' process; cCustomPIMphony inherits them. Each helper opens and closes its own key per call. On a
' missing key, a missing value or a caught exception, each returns a neutral result (0, an empty
' string or False), tracing the exception.
Option Strict On
Option Explicit On 
Imports Microsoft.VisualBasic.Strings
Imports System.Runtime.InteropServices
Imports System.Resources
Imports System.Environment
Imports Microsoft.Win32

Public Class cUtile

    'de la base de registre vers une variable
    Public Shared Function GetlongValue(ByVal strKey As String, ByVal strValue As String) As Long
        Dim regkey As RegistryKey = Nothing
        Dim lValueRetour As Long = 0
        Try

            regkey = Registry.CurrentUser.OpenSubKey(strKey)

            If (regkey Is Nothing) Then
                Return lValueRetour
            End If
            ' GetValue returns the default 0 when the name is absent. CLng turns a numeric string
            ' such as "42" into 42, while text such as "abc" throws and ends as 0 in the catch.
            lValueRetour = CLng(regkey.GetValue(strValue, 0))
            regkey.Close()
            Return lValueRetour
        Catch e As Exception
            If Not (regkey Is Nothing) Then
                regkey.Close()
            End If
            cTrace.TraceError(e, cAppUpdaterException.APP_GENERAL_STRING & "Key " & strKey & " Value" & strValue, "")
            GetlongValue = 0
        End Try
    End Function

    'de la base de registre vers une variable
    Public Shared Function GetValue(ByVal strKey As String, ByVal strValue As String) As String
        Dim regkey As RegistryKey = Nothing
        Dim strValueRetour As String = String.Empty
        Try

            regkey = Registry.CurrentUser.OpenSubKey(strKey)

            If (regkey Is Nothing) Then
                Return strValueRetour
            End If
            strValueRetour = CStr(regkey.GetValue(strValue, ""))
            regkey.Close()
            ' The VB Trim turns a Nothing result into an empty string, so callers do not receive
            ' Nothing from this path.
            Return Trim(strValueRetour)
        Catch e As Exception
            If Not (regkey Is Nothing) Then
                regkey.Close()
            End If
            cTrace.TraceError(e, cAppUpdaterException.APP_GENERAL_STRING & "Key " & strKey & " Value" & strValue, "")
            GetValue = ""
        End Try
    End Function

    'de la base de registre vers une variable
    Public Shared Function IsExist(ByVal strKey As String, ByVal strValue As String) As Boolean
        Dim regkey As RegistryKey = Nothing
        Dim strValueRetour As String = String.Empty
        Try

            regkey = Registry.CurrentUser.OpenSubKey(strKey)

            If (regkey Is Nothing) Then
                Return False
            End If
            ' Without a default, RegistryKey.GetValue returns Nothing for an absent name, which
            ' signals non-existence; a value holding an empty string still counts as present.
            strValueRetour = CStr(regkey.GetValue(strValue))
            regkey.Close()
            If (strValueRetour Is Nothing) Then
                Return False
            End If
            Return True
        Catch e As Exception
            If Not (regkey Is Nothing) Then
                regkey.Close()
            End If
            cTrace.TraceError(e, cAppUpdaterException.APP_GENERAL_STRING & "Key " & strKey & " Value" & strValue, "")
            IsExist = False
        End Try
    End Function

    'ecriture de la base de registre depuis une variable
    Public Shared Function SetValue( _
        ByVal strKey As String, _
        ByVal strValue As String, _
        ByVal strValueData As String _
    ) As Boolean
        Dim regkey As RegistryKey = Nothing
        Try

            ' CreateSubKey opens the key for writing, creating the path when missing. With
            ' strValueData Nothing the key is still created, nothing is written, and the result is
            ' True.
            regkey = Registry.CurrentUser.CreateSubKey(strKey)

            If (regkey Is Nothing) Then
                Return False
            End If
            If (Not strValueData Is Nothing) Then
                regkey.SetValue(strValue, strValueData)
            End If
            regkey.Close()
            Return True
        Catch e As Exception
            If Not (regkey Is Nothing) Then
                regkey.Close()
            End If
            cTrace.TraceError(e, cAppUpdaterException.APP_GENERAL_STRING & "Key:" & strKey & " Value:" & strValue & " ValueData:" & strValueData, "")
            SetValue = False
        End Try
    End Function

    ''' <summary>
    ''' Indicates whether another instance of this application is running
    ''' </summary>
    ''' <returns>True if the application is already running, False else</returns>
    ''' <remarks>
    ''' </remarks>
    Public Shared Function AnotherInstance() As Boolean

        Dim liIndex As Integer = 0
        Dim lProcessThread() As Process

        ' The name lookup includes the current process, so the result depends only on the count.
        ' One match gives UBound 0 and False; two or more give True whatever the handle comparison
        ' finds.
        lProcessThread = Process.GetProcessesByName(Process.GetCurrentProcess.ProcessName)

        If (UBound(lProcessThread) > 0) Then
            Dim mainHandle As IntPtr
            For liIndex = 0 To UBound(lProcessThread) - 1

                mainHandle = Process.GetCurrentProcess.MainWindowHandle

                'if more than this instance of the process, exit
                If mainHandle.ToInt32 <> lProcessThread(liIndex).MainWindowHandle.ToInt32 Then
                    Exit For
                End If

            Next liIndex
            Return True
        Else
            Return False
        End If

    End Function

End Class
