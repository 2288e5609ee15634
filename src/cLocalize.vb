' Loads a culture-specific resource assembly and uses it to translate strings written as
' "number=default text". GetString looks up the numeric part as a resource key and falls back to
' the default text. The formatting overload fills placeholders in that result, and LocalizeForm
' walks a form's control tree replacing each non-empty Text. The constructor must run first, since
' every lookup goes through the resource manager it creates.
Imports System.Reflection
Imports System.Resources
Imports System.Globalization

Public Class cLocalize
    Dim theCulture As String
    Dim rm As ResourceManager = Nothing
    Dim ci As CultureInfo
    Dim myAssembly As [Assembly]

    Public Sub New(ByVal sAssemblyName As String, ByVal theCulture As String, ByVal sBaseName As String)
        If rm Is Nothing Then
            Dim bUseExecutingAssembly As Boolean = False
            ' An unknown culture name throws here, outside the Try, so construction fails.
            ci = New CultureInfo(theCulture)
            Try

                ' The display name becomes, for example, "Res,culture=fr-FR"; if that assembly
                ' cannot be loaded, lookups fall back to the executing assembly's resources.
                myAssembly = [Assembly].Load(sAssemblyName & ",culture=" & theCulture)
            Catch ev As Exception
                bUseExecutingAssembly = True
            End Try
            If bUseExecutingAssembly Then
                rm = New ResourceManager(sBaseName, [Assembly].GetExecutingAssembly())
            Else
                rm = New ResourceManager(sBaseName, myAssembly)
            End If
        End If


    End Sub

    Private Sub LocalizeControl(ByRef ctl As Control)
        For Each ctlcontrol As Control In ctl.Controls
            If ctlcontrol.HasChildren Then
                ' Children are handled first, depth-first, so controls nested at any depth are
                ' translated.
                LocalizeControl(ctlcontrol)
            End If
            If ctlcontrol.Text <> String.Empty Then
                ctlcontrol.Text = GetString(ctlcontrol.Text)
            End If
        Next
    End Sub

    Public Sub LocalizeForm(ByRef frmForm As Form)
        For Each ctlcontrol As Control In frmForm.Controls
            If ctlcontrol.HasChildren Then
                LocalizeControl(ctlcontrol)
            End If
            If ctlcontrol.Text <> String.Empty Then
                ctlcontrol.Text = GetString(ctlcontrol.Text)
            End If
        Next
    End Sub

    Public Function GetString(ByVal sId As String, ByVal ParamArray args() As Object) As String
        Try
            Dim localizedValue As String = GetString(sId)

            If localizedValue Is Nothing Then

                Return ""
            Else
                ' A format string naming more arguments than were given, such as "{1}" with one
                ' argument, throws and yields an empty string.
                localizedValue = String.Format(localizedValue, args)
                Return localizedValue

            End If
        Catch
            Return ""
        End Try
    End Function
    Public Function GetString(ByVal sId As String) As String
        Dim res As String = String.Empty
        Dim sKeynumeric As String
        Dim ipos As Integer
        Try
            If sId Is Nothing Then Return Nothing  'don't return string.format(...
            ' Example: "12=Save" gives ipos 2 and key "12". A missing resource returns "Save", a
            ' key that IsNumeric rejects such as "ab" returns String.Empty, and text with no "="
            ' returns Nothing.
            ipos = sId.IndexOf("=")
            If ipos = -1 Then Return Nothing  'don't return string.format(...
            sKeynumeric = sId.Substring(0, ipos)
            If IsNumeric(sKeynumeric) Then

                Try
                    res = rm.GetString(sKeynumeric)

                Catch ex As Exception
                    If sId.Length > ipos Then
                        res = sId.Substring(ipos + 1)

                    End If
                End Try
                If res Is Nothing Then
                    If sId.Length > ipos Then


                        Return sId.Substring(ipos + 1)

                    End If

                End If

            End If

        Catch ex As Exception
            res = String.Empty

        End Try

        Return res


    End Function

End Class
