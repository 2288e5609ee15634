Imports System.IO
Imports System.Reflection
Imports System.Security.Cryptography
Imports Microsoft.Win32

<CollectionDefinition("Program")>
Public Class ProgramCollection
    Implements ICollectionFixture(Of ProgramFixture)
End Class

''' <summary>
''' The program as modMain starts it, inside the test host, whose home, machine registry and event
''' log are folders of its own (test.runsettings). The update service stand-in answers from a copy
''' of its offer that the tests change, and stubs/ comes first on PATH for the msiexec stand-in.
''' </summary>
Public Class ProgramFixture
    Implements IDisposable

    Public Shared ReadOnly Repo As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../.."))
    Public Shared ReadOnly Home As String = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
    Public Shared ReadOnly Work As String = Path.Combine(Path.GetDirectoryName(Home), "work")
    Public Shared ReadOnly EventLogFolder As String = Environment.GetEnvironmentVariable("MONO_EVENTLOG_TYPE").Substring("local:".Length)
    Public Shared ReadOnly ServiceFolder As String = Path.Combine(Work, "service")
    Public Shared ReadOnly UpdateDir As String = Path.Combine(Work, "download")
    Public Shared ReadOnly MsiexecLog As String = Path.Combine(Work, "msiexec.log")
    Private Shared ReadOnly output As New List(Of String)
    Private Shared service As Process

    Public Sub New()
        Assert.EndsWith("OnlineUpdate.Tests/home", Home)
        For Each folder As String In {Path.Combine(Home, ".mono"), Environment.GetEnvironmentVariable("MONO_REGISTRY_PATH"), EventLogFolder, Work}
            If Directory.Exists(folder) Then Directory.Delete(folder, True)
        Next
        File.Delete(Path.Combine(Home, "aocUpdate.log"))
        Directory.CreateDirectory(Path.Combine(ServiceFolder, "files"))
        Environment.SetEnvironmentVariable("PATH", Path.Combine(Repo, "stubs") & ":" & Environment.GetEnvironmentVariable("PATH"))
        Environment.SetEnvironmentVariable("MSIEXEC_LOG", MsiexecLog)
        Install()
        StartService()
        ' What modMain.Main does before its branches.
        cTrace.initTrace("aocUpdate.log", "OnlineTrace")
        ' Mono's System.Web, once a service client loads it, reads the settings of the entry
        ' program, which a test domain lacks: the program's own settings are read before that.
        Assert.Equal("http://localhost:18080/UpdateServices.asmx", cConfig.URL)
        cCustomPIMphony.CustomizationRead()
        cCustomPIMphony.AppTitle() = cCustomPIMphony.localizer.GetString("1042={0} Online Update", cCustomPIMphony.ShortName)
        cAppUpdater.createEventLog(cCustomPIMphony.ShortName)
    End Sub

    ''' <summary>
    ''' The installed client of stubs/ClientInstall, with the given Name=Value changes (an empty value
    ''' deletes), nothing else in the registry, and the stand-in offering 5.3.200 in an .msi.
    ''' </summary>
    Public Shared Sub Install(ByVal ParamArray changes() As String)
        Registry.CurrentUser.DeleteSubKeyTree("Software\Lormevan", False)
        Registry.LocalMachine.DeleteSubKeyTree("Software\Lormevan", False)
        If Directory.Exists(UpdateDir) Then Directory.Delete(UpdateDir, True)
        SetValues("Version=5.2", "Build=140", "OPE=LRM", "CSGlobOnlineUpdateEnabled=1", "CSGlogOnlineUpdateKey=7", "lang=0", "OnlineUpdateUpdateDir=" & UpdateDir)
        SetValues(changes)
        Offer("5.3.200", "PIMphony-update.msi")
        SyncLock output
            output.Clear()
        End SyncLock
    End Sub

    Public Shared Sub SetValues(ByVal ParamArray values() As String)
        For Each value As String In values
            Dim name As String = value.Substring(0, value.IndexOf("="c))
            Dim root As RegistryKey = If({"Version", "Build", "OPE"}.Contains(name), Registry.LocalMachine, Registry.CurrentUser)
            Using key As RegistryKey = root.CreateSubKey(If(root Is Registry.LocalMachine, "Software\Lormevan\4902\Install", CS_AOC_AOCPHONE_SETTINGS_KEY))
                If value.EndsWith("=") Then key.DeleteValue(name, False) Else key.SetValue(name, value.Substring(name.Length + 1))
            End Using
        Next
    End Sub

    Public Shared Function Setting(ByVal name As String) As String
        Return cUtile.GetValue(CS_AOC_AOCPHONE_SETTINGS_KEY, name)
    End Function

    ''' <summary>Writes the offer of the update service stand-in; the file is a copy of its own.</summary>
    Public Shared Sub Offer(ByVal version As String, ByVal fileName As String)
        Dim target As String = Path.Combine(ServiceFolder, "files", fileName)
        If Not File.Exists(target) Then File.Copy(Path.Combine(Repo, "stubs/UpdateService/files/PIMphony-update.msi"), target)
        Call <Offer><Version><%= version %></Version><FileName><%= fileName %></FileName><InfoPath>http://localhost/info</InfoPath></Offer>.Save(Path.Combine(ServiceFolder, "offer.xml"))
    End Sub

    Public Shared Function MD5Of(ByVal file As String) As String
        Using md5 As MD5 = MD5.Create()
            Return Convert.ToBase64String(md5.ComputeHash(IO.File.ReadAllBytes(file)))
        End Using
    End Function

    Public Shared Sub StartService()
        Dim info As New ProcessStartInfo("mono", String.Format("""{0}"" 18080 ""{1}""", Path.Combine(Repo, "stubs/UpdateService/bin/Debug/net48/UpdateService.exe"), Path.Combine(ServiceFolder, "offer.xml"))) With {
            .UseShellExecute = False, .RedirectStandardOutput = True}
        service = Process.Start(info)
        AddHandler service.OutputDataReceived, Sub(sender, e)
                                                   SyncLock output
                                                       If e.Data IsNot Nothing Then output.Add(e.Data)
                                                   End SyncLock
                                               End Sub
        service.BeginOutputReadLine()
        Assert.True(WaitFor(Function() Seen("Update service stand-in on port 18080")))
    End Sub

    Public Shared Sub StopService()
        service.Kill()
        service.WaitForExit()
    End Sub

    ''' <summary>True once the stand-in has printed a line that starts so since the last Install.</summary>
    Public Shared Function Seen(ByVal line As String) As Boolean
        SyncLock output
            Return output.Any(Function(printed) printed.StartsWith(line))
        End SyncLock
    End Function

    ''' <summary>Pumps the test thread's messages until the condition holds, at most 20 seconds.</summary>
    Public Shared Function WaitFor(ByVal condition As Func(Of Boolean)) As Boolean
        Dim watch As Stopwatch = Stopwatch.StartNew()
        Do Until condition() OrElse watch.Elapsed.TotalSeconds > 20
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
        Return condition()
    End Function

    ''' <summary>The lines of the trace file written since the given length of it.</summary>
    Public Shared Function TraceSince(ByVal length As Long) As String
        Using reader As New StreamReader(New FileStream(Path.Combine(Home, "aocUpdate.log"), FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            reader.BaseStream.Position = length
            Return reader.ReadToEnd()
        End Using
    End Function

    Public Shared Function TraceLength() As Long
        Return New FileInfo(Path.Combine(Home, "aocUpdate.log")).Length
    End Function

    Public Shared Function EventLogHolds(ByVal folder As String, ByVal message As String) As Boolean
        Return Directory.Exists(folder) AndAlso Directory.GetFiles(folder, "*.log", SearchOption.AllDirectories).Any(
            Function(f) File.ReadAllText(f).Contains("Source: PIMphony") AndAlso File.ReadAllText(f).Contains(message))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        StopService()
        Registry.CurrentUser.DeleteSubKeyTree("Software\Lormevan", False)
        Registry.LocalMachine.DeleteSubKeyTree("Software\Lormevan", False)
    End Sub
End Class

''' <summary>
''' Answers each modal window that the program opens, from a Windows Forms timer on the test's
''' thread: a message box with the given button, keeping its text, the folder picker with OK, and
''' frmpwd with user and password, remembered.
''' </summary>
Public Class Dialogs
    Implements IDisposable

    Public ReadOnly Messages As New List(Of String)
    Private ReadOnly answer As DialogResult
    Private ReadOnly answered As New HashSet(Of Form)
    Private WithEvents timer As New Timer With {.Interval = 100}

    Public Sub New(Optional ByVal answer As DialogResult = DialogResult.OK)
        Me.answer = answer
        timer.Start()
    End Sub

    Private Sub AnswerOpenWindows() Handles timer.Tick
        For Each window As Form In Application.OpenForms.Cast(Of Form)().ToArray()
            If Not window.Visible OrElse Not answered.Add(window) Then Continue For
            If window.GetType().Name = "MessageBoxForm" Then
                Messages.Add(CStr(window.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(window)))
                window.DialogResult = answer
            ElseIf window.GetType().Name = "DialogForm" Then
                window.DialogResult = DialogResult.OK
            ElseIf TypeOf window Is frmpwd Then
                Dim credentials As frmpwd = CType(window, frmpwd)
                credentials.txtlogin.Text = "user"
                credentials.txtpwd.Text = "password"
                credentials.ckrmind.Checked = True
                window.DialogResult = DialogResult.OK
            Else
                answered.Remove(window)
            End If
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        timer.Dispose()
    End Sub
End Class
