' Stand-in for the client's installation: writes the registry values that the installed client and
' its administrator leave for OnlineUpdate, through Microsoft.Win32.Registry into Mono's registry
' (HKLM under MONO_REGISTRY_PATH or /etc/mono/registry, HKCU under HOME).
' Usage: ClientInstall.exe [Name=Value ...]. A name of the Install key goes to HKLM, any other to
' the HKCU Settings key; an empty value deletes the value. Values not named keep their defaults.
Imports Microsoft.Win32

Module ClientInstall
    Sub Main(ByVal args() As String)
        Dim install As New Dictionary(Of String, String) From {
            {"Version", "5.2"}, {"Build", "140"}, {"OPE", "LRM"}, {"4902ShortName", "PIMphony"}}
        Dim settings As New Dictionary(Of String, String) From {
            {"CSGlobOnlineUpdateEnabled", "1"}, {"CSGlogOnlineUpdateKey", "7"}, {"lang", "0"},
            {"OnlineUpdateUpdateDir", IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "A4902", "download")}}
        For Each arg As String In args
            Dim name As String = arg.Substring(0, arg.IndexOf("="c))
            If install.ContainsKey(name) Then
                install(name) = arg.Substring(name.Length + 1)
            Else
                settings(name) = arg.Substring(name.Length + 1)
            End If
        Next
        Write(Registry.LocalMachine, "Software\Lormevan\4902\Install", install)
        Write(Registry.CurrentUser, "Software\Lormevan\4902\AOCPhone\Settings", settings)
    End Sub

    Private Sub Write(ByVal root As RegistryKey, ByVal keyName As String, ByVal values As Dictionary(Of String, String))
        Using key As RegistryKey = root.CreateSubKey(keyName)
            For Each value As KeyValuePair(Of String, String) In values
                If value.Value = "" Then
                    key.DeleteValue(value.Key, False)
                Else
                    key.SetValue(value.Key, value.Value)
                End If
                Console.WriteLine(key.Name & "\" & value.Key & " = " & value.Value)
            Next
        End Using
    End Sub
End Module
