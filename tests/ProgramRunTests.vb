Imports System.IO
Imports System.Net

''' <summary>
''' The built program run as a user runs it, with no argument: one child process a case, since
''' modMain's mutex lives as long as its process, with a home, machine registry and event log of its
''' own that the client installation stand-in fills. None of these runs opens a window.
''' </summary>
<Collection("Program")>
Public Class ProgramRunTests
    Private ReadOnly folder As String = Path.Combine(ProgramFixture.Work, "run-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        ProgramFixture.Install()
    End Sub

    Private Sub RunMono(ByVal program As String, ByVal arguments As String)
        Dim info As New ProcessStartInfo("mono", """" & program & """ " & arguments) With {.UseShellExecute = False}
        info.EnvironmentVariables("HOME") = folder
        ' The same user as the test host, for the keys that protect a remembered password.
        info.EnvironmentVariables("XDG_CONFIG_HOME") = Path.Combine(ProgramFixture.Home, ".config")
        info.EnvironmentVariables("MONO_REGISTRY_PATH") = Path.Combine(folder, "machine")
        info.EnvironmentVariables("MONO_EVENTLOG_TYPE") = "local:" & Path.Combine(folder, "eventlog")
        Using child As Process = Process.Start(info)
            If Not child.WaitForExit(60000) Then
                child.Kill()
                Assert.True(False, program & " did not end")
            End If
        End Using
    End Sub

    ''' <summary>Installs the client with these Name=Value changes, runs the program and returns its trace.</summary>
    Private Function PolicyRun(ByVal values As String, Optional ByVal program As String = "src/bin/Debug/net48/OnlineUpdate.exe") As String
        RunMono(Path.Combine(ProgramFixture.Repo, "stubs/ClientInstall/bin/Debug/net48/ClientInstall.exe"), values)
        RunMono(Path.Combine(ProgramFixture.Repo, program), "")
        Return File.ReadAllText(Path.Combine(folder, "aocUpdate.log"))
    End Function

    Private Function Setting(ByVal name As String) As String
        Return XElement.Load(Path.Combine(folder, ".mono/registry/CurrentUser/software/lormevan/4902/aocphone/settings/values.xml")).
            Elements("value").Where(Function(value) value.@name = name).Select(Function(value) value.Value).FirstOrDefault()
    End Function

    Private Shared Function DaysAgo(ByVal days As Integer) As String
        Return Now.AddDays(-days).ToFileTime().ToString()
    End Function

    <Theory>
    <InlineData("CSGlobOnlineUpdateEnabled=", "Online Update is disabled")>
    <InlineData("CSUse=0", "Exit Aplication : CSUse = false")>
    <InlineData("CSGlogOnlineUpdateKey=-1", "Update, Never mode is activated")>
    <InlineData("CSGlogOnlineUpdateKey=0", "Update, Manual mode is activated")>
    <InlineData("OnlineUpdateLastUpdate=today", "Update, No time to check")>
    Public Sub PolicyRun_ChecksNothing(ByVal values As String, ByVal traced As String)
        Dim trace As String = PolicyRun(values.Replace("today", DaysAgo(0)))
        Assert.Contains(traced, trace)
        Assert.DoesNotContain("C -> S : Check Update", trace)
    End Sub

    <Fact>
    Public Sub PolicyRun_DueCheckFindsTheClientUpToDateAndSavesTheDate()
        Dim lastCheck As String = DaysAgo(8)
        Dim trace As String = PolicyRun("Version=5.3 Build=200 OnlineUpdateLastUpdate=" & lastCheck)
        Assert.Contains("S -> C : Check Update", trace)
        Assert.True(CLng(Setting("OnlineUpdateLastUpdate")) > CLng(lastCheck))
        Assert.Equal(Now.ToString("dd/MM/yyyy"), Setting("OnlineUpdateLastUpdateDisplay"))
        Assert.Equal("1", Setting("CSOnlineUpdateUpdated"))
        Assert.True(ProgramFixture.EventLogHolds(Path.Combine(folder, "eventlog"), "Your application is up-to-date"))
    End Sub

    <Fact>
    Public Sub PolicyRun_AdministratorsRequirementChecksEvenInManualModeAndKeepsTheDate()
        Dim lastCheck As String = DaysAgo(1)
        Dim trace As String = PolicyRun("Version=5.3 Build=200 CSGlogOnlineUpdateKey=0 CSUserOnlineUpdateToBeUpdated=1 OnlineUpdateLastUpdate=" & lastCheck)
        Assert.Contains("Update, check for updates by admin", trace)
        Assert.Equal("1", Setting("CSOnlineUpdateUpdated"))
        Assert.Equal(lastCheck, Setting("OnlineUpdateLastUpdate"))
    End Sub

    <Fact>
    Public Sub PolicyRun_ServiceUrlOtherThanHttpsGivesWayToTheConfiguredOne()
        Dim trace As String = PolicyRun("Version=5.3 Build=200 CSOnlineUpdateURL=http://elsewhere.example/UpdateServices.asmx")
        Assert.Contains("InitWebService URL : http://localhost:18080/UpdateServices.asmx", trace)
        Assert.Equal("1", Setting("CSOnlineUpdateUpdated"))
    End Sub

    <Fact>
    Public Sub Proxy_CredentialsAskedAndRememberedAnswerTheProxysNextChallenge()
        ' In the test host, a challenge from the test's own service opens frmpwd, whose credentials
        ' are remembered; the password is not saved as it was typed.
        cReq.CheckMandatoryData()
        Dim updater As New cAppUpdater()
        Using service As New OneAnswer("<Out><Result>ONLINE_UPDATE_ISUPTODATE</Result></Out>", 200, True), dialogs As New Dialogs()
            Assert.Equal(cAppUpdater.APP_SUCCESS_OK, updater.CheckForUpdates())
        End Using
        updater.oUpdateManager.Dispose()
        Dim saved As String = ProgramFixture.Setting("OnlineUpdateProxyMPD")
        Assert.Equal({"1", "user"}, {ProgramFixture.Setting("OnlineUpdateProxyRemind"), ProgramFixture.Setting("OnlineUpdateProxyUser")})
        Assert.NotEqual("password", saved)
        ' Loopback addresses never go through a proxy, so this copy of the program reaches the
        ' service by the machine's name, through a proxy with basic authentication.
        Dim program As String = Path.Combine(folder, "program", "OnlineUpdate.exe")
        Directory.CreateDirectory(Path.GetDirectoryName(program))
        Dim built As String = Path.Combine(ProgramFixture.Repo, "src/bin/Debug/net48/OnlineUpdate.exe")
        File.Copy(built, program)
        File.WriteAllText(program & ".config", File.ReadAllText(built & ".config").Replace("localhost", Dns.GetHostName()))
        Using proxy As New BasicAuthProxy()
            Dim trace As String = PolicyRun("Version=5.3 Build=200 OnlineUpdateUseDefaultProxy=0 OnlineUpdateProxyIpAddr=127.0.0.1 OnlineUpdateProxyPort=18888 " &
                                            "OnlineUpdateProxyRemind=1 OnlineUpdateProxyUser=user OnlineUpdateProxyMPD=" & saved, program)
            Assert.Contains("S -> C : Check Update - use saved authentication settings user", trace)
            Assert.Equal("1", Setting("CSOnlineUpdateUpdated"))
            Assert.Equal({"POST http://" & Dns.GetHostName() & ":18080/UpdateServices.asmx"}, proxy.Forwarded)
        End Using
    End Sub
End Class

''' <summary>
''' A proxy of the test's own on port 18888. It answers 407 to a request without the basic
''' authentication of user and password, and forwards the others, keeping their method and target.
''' Each request is read whole before the answer, so a challenge never cuts one short.
''' </summary>
Public Class BasicAuthProxy
    Implements IDisposable

    Public ReadOnly Forwarded As New List(Of String)
    Private ReadOnly listener As New HttpListener()

    Public Sub New()
        listener.Prefixes.Add("http://+:18888/")
        listener.Start()
        listener.BeginGetContext(AddressOf Answer, Nothing)
    End Sub

    Private Sub Answer(ByVal pending As IAsyncResult)
        Dim context As HttpListenerContext
        Try
            context = listener.EndGetContext(pending)
        Catch closed As Exception
            Return
        End Try
        listener.BeginGetContext(AddressOf Answer, Nothing)
        Dim body() As Byte = New BinaryReader(context.Request.InputStream).ReadBytes(CInt(context.Request.ContentLength64))
        If context.Request.Headers("Proxy-Authorization") <> "Basic " & Convert.ToBase64String(Text.Encoding.ASCII.GetBytes("user:password")) Then
            context.Response.StatusCode = 407
            context.Response.AddHeader("Proxy-Authenticate", "Basic realm=""proxy""")
        Else
            SyncLock Forwarded
                Forwarded.Add(context.Request.HttpMethod & " " & context.Request.RawUrl)
            End SyncLock
            Using client As New WebClient With {.Proxy = Nothing}
                client.Headers("Content-Type") = context.Request.ContentType
                client.Headers("SOAPAction") = context.Request.Headers("SOAPAction")
                Dim answer() As Byte = client.UploadData(context.Request.RawUrl, context.Request.HttpMethod, body)
                context.Response.ContentType = client.ResponseHeaders("Content-Type")
                context.Response.OutputStream.Write(answer, 0, answer.Length)
            End Using
        End If
        context.Response.Close()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        listener.Close()
    End Sub
End Class
