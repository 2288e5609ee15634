Imports System.IO
Imports System.Net
Imports System.Reflection
Imports Microsoft.Win32

''' <summary>The rules, branches and error paths that the jobs rest on, grouped by part.</summary>
<Collection("Program")>
Public Class RuleTests
    ''' <summary>
    ''' xUnit builds a new instance for each test, so ProgramFixture.Install runs before every test
    ''' in this class, and each test starts from the state that call leaves.
    ''' </summary>
    Public Sub New()
        ProgramFixture.Install()
    End Sub

    ''' <summary>Runs the action with cConfig's cached choices cleared, then puts them back.</summary>
    Private Shared Sub WithFreshConfig(ByVal action As Action)
        ' The snapshot takes every non-constant private static field of cConfig, not only the two
        ' flags cleared below, so the Finally block can restore all cached state. Const fields are
        ' skipped because SetValue on a literal field throws.
        Dim fields() As FieldInfo = GetType(cConfig).GetFields(BindingFlags.NonPublic Or BindingFlags.Static).Where(Function(field) Not field.IsLiteral).ToArray()
        ' The values are read before anything is cleared, so the restore below puts back exactly
        ' what earlier tests left.
        Dim saved() As Object = fields.Select(Function(field) field.GetValue(Nothing)).ToArray()
        ' The names must match cConfig's fields exactly; GetField returns Nothing for an unknown
        ' name, and the loop then fails before the action runs.
        For Each name As String In {"mvarbIsConfigured", "mvarWebInitialized"}
            GetType(cConfig).GetField(name, BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, False)
        Next
        ' Restoring in Finally means a failing assertion inside the action still leaves cConfig as
        ' it was for later tests in the collection.
        Try
            action()
        Finally
            ' The restore covers the two cleared flags as well, so their earlier values come back
            ' with everything else.
            For i As Integer = 0 To fields.Length - 1
                fields(i).SetValue(Nothing, saved(i))
            Next
        End Try
    End Sub

    ''' <summary>
    ''' With CSUserState=1, the user's value 3 is returned. The same value without that flag yields
    ''' 7, which this test does not set. An empty CSGlogOnlineUpdateKey yields -2.
    ''' </summary>
    <Theory>
    <InlineData("CSUserState=1 CSUserOnlineUpdateCheck=3", 3)>
    <InlineData("CSUserOnlineUpdateCheck=3", 7)>
    <InlineData("CSGlogOnlineUpdateKey=", -2)>
    Public Sub Config_CheckIsTheUsersOrTheGlobalValueOrUndefined(ByVal values As String, ByVal check As Integer)
        ' Splitting on spaces lets one InlineData string set several settings, so no single
        ' setting may contain a space.
        ProgramFixture.SetValues(values.Split(" "c))
        ' Check is read inside WithFreshConfig so that it sees the values just set rather than a
        ' choice cached by an earlier test.
        WithFreshConfig(Sub() Assert.Equal(check, cConfig.Check))
    End Sub

    <Fact>
    Public Sub Config_HttpsServiceUrlIsTakenInLowerCase()
        ' The whole address, path included, must come back lowercased, not only the scheme and
        ' host.
        ProgramFixture.SetValues("CSOnlineUpdateURL=HTTPS://Update.Example/UpdateServices.asmx")
        WithFreshConfig(Sub() Assert.Equal("https://update.example/updateservices.asmx", cConfig.URL))
    End Sub

    ''' <summary>
    ''' Port 99999 is out of range and only the address is named. A non-numeric port is named as
    ''' address:port. A host under a reserved ending that never resolves, with a valid port, is also
    ''' named with its port.
    ''' </summary>
    <Theory>
    <InlineData("127.0.0.1", "99999", "127.0.0.1")>
    <InlineData("127.0.0.1", "proxy", "127.0.0.1:proxy")>
    <InlineData("no-such-host.invalid", "8080", "no-such-host.invalid:8080")>
    Public Sub Config_ProxyAddressErrorsNameTheAddress(ByVal address As String, ByVal port As String, ByVal named As String)
        ' Turning the default proxy off makes the Proxy getter build the proxy from the address
        ' and port given here.
        ProgramFixture.SetValues("OnlineUpdateUseDefaultProxy=0", "OnlineUpdateProxyIpAddr=" & address, "OnlineUpdateProxyPort=" & port)
        ' Proxy is a property, so it is wrapped in a lambda to let Assert.Throws catch what the
        ' getter throws.
        Dim failure As cAppUpdaterException = Assert.Throws(Of cAppUpdaterException)(Function() cConfig.Proxy)
        Assert.Equal("This IP address (or name) of the proxy Server is invalid: " & named & ". Please, check your internet settings.", cAppErr.GetErrMsg(failure))
    End Sub

    <Fact>
    Public Sub Result_MalformedAnswerIsRefusedAndAMissingElementIsEmpty()
        ' A truncated document makes the constructor throw, and the raw answer text follows the
        ' colon in the message.
        Dim malformed As cAppUpdaterException = Assert.Throws(Of cAppUpdaterException)(Function() New cResult("<Out><Result>"))
        Assert.Equal("Can not interpret the response from Server: <Out><Result>", cAppErr.GetErrMsg(malformed))
        ' The well-formed answer has no InfoPath element, and InfoPath must come back as an empty
        ' string rather than Nothing.
        Dim answer As New cResult("<Out><Result>ONLINE_UPDATE_ISUPTODATE</Result></Out>")
        Assert.Equal({"ONLINE_UPDATE_ISUPTODATE", ""}, {answer.Result, answer.InfoPath})
    End Sub

    <Fact>
    Public Sub Customizer_InfoFollowsTheClientsSettings()
        ' A new customizer is built and initialized on each call, so GetInfo reflects the settings
        ' written just before. The indexes are always asked in the same order: language, profile,
        ' PIM, release, CPU id.
        Dim info As Func(Of String()) = Function()
                                            Dim custom As New cCustomPIMphony()
                                            custom.Initialize()
                                            Return {cCustomPIMphony.Info_AppLanguage, cCustomPIMphony.Info_AppProfile, cCustomPIMphony.Info_AppPIM,
                                                    cCustomPIMphony.Info_SoftRel, cCustomPIMphony.Info_CPUID}.Select(Function(index) custom.GetInfo(index)).ToArray()
                                        End Function
        ' First case: lang=1 gives "fra" and profile "1" gives "pro". The PIM name comes back
        ' lowercased without its punctuation. Release 2.1 and the 8-digit CPU id pass through
        ' unchanged.
        ProgramFixture.SetValues("lang=1", "SoftRel=2.1", "CSCPUID=12345678")
        cUtile.SetValue("Software\Lormevan\4902\Install", "ProductProfil", "1")
        cUtile.SetValue("Software\Lormevan\4902\Popup", "PIMNameselect", "ACT!")
        Assert.Equal({"fra", "pro", "act", "2.1", "12345678"}, info())

        ' Second case: lang=16 gives "gbr", profile "7" gives "basic", and this PIM name comes
        ' back exactly as stored. Release "10.12" and the 9-digit CPU id both come back empty.
        ProgramFixture.SetValues("lang=16", "SoftRel=10.12", "CSCPUID=123456789")
        cUtile.SetValue("Software\Lormevan\4902\Install", "ProductProfil", "7")
        cUtile.SetValue("Software\Lormevan\4902\Popup", "PIMNameselect", "Outlook")
        Assert.Equal({"gbr", "basic", "Outlook", "", ""}, info())
    End Sub

    ''' <summary>
    ''' This reads the identifier that cReq.Init keeps in the registry.
    ''' </summary>
    Private Shared Function StoredGuid() As String
        Return cUtile.GetValue("Software\Lormevan\4902Update", "PIMID")
    End Function

    <Fact>
    Public Sub Request_GuidIsKeptAcrossRunsAndAMalformedOneReplaced()
        ' The first Init creates or reads the identifier. The second must leave it unchanged.
        cReq.Init()
        Dim first As String = StoredGuid()
        cReq.Init()
        Assert.Equal(first, StoredGuid())
        ' Overwriting the identifier with text that is not a GUID must make the next Init store a
        ' new one.
        cUtile.SetValue("Software\Lormevan\4902Update", "PIMID", "not-a-guid")
        cReq.Init()
        Assert.NotEqual(first, StoredGuid())
        ' New Guid parses the stored text and ToString writes it back in the default lowercase,
        ' hyphenated form, so equality proves the stored value is already in that form.
        Assert.Equal(StoredGuid(), New Guid(StoredGuid()).ToString())
    End Sub

    <Fact>
    Public Sub Request_XmlCarriesTheIdentityVersionAndClient()
        ' Every test here that builds a request or an updater calls CheckMandatoryData first.
        cReq.CheckMandatoryData()
        Dim check As XElement = XElement.Parse(New cReqCheckForUpdate().GetRequestValue())
        ' The version 5.2.140 and the language gbr are not set in this test, so they come from the
        ' state ProgramFixture.Install leaves. PlatformType is the name of the runtime's OS
        ' platform value.
        Assert.Equal({"CheckForUpdate_In", "1.0", StoredGuid(), "5.2.140", "LRM", "gbr", Environment.OSVersion.Platform.ToString()},
                     {check.Name.LocalName, check.@version, check.<GUID>.Value, check.<Version>.Value, check.<Operator>.Value, check.<Language>.Value, check.<PlatformType>.Value})
        ' HashGUID must be exactly 32 uppercase hexadecimal digits, which is 128 bits.
        Assert.Matches("^[0-9A-F]{32}$", check.<HashGUID>.Value)
        Assert.Equal({"PIMphony", "basic", "none", "set"}, {check.<Application>.@Product, check.<Application>.<AppProfile>.Value, check.<Application>.<AppPIM>.Value, check.<Application>.<AppType>.Value})

        ' The completion request must repeat the check request's GUID and HashGUID, so the two
        ' requests can be matched.
        Dim done As XElement = XElement.Parse(New cReqDownloadComplete().GetRequestValue())
        Assert.Equal({"DownloadComplete_In", StoredGuid(), check.<HashGUID>.Value, "5.2.140", "PIMphony"},
                     {done.Name.LocalName, done.<GUID>.Value, done.<HashGUID>.Value, done.<Version>.Value, done.<Application>.@Product})
    End Sub

    ''' <summary>
    ''' Code -3 appends the data after a colon and -2 does not. Code -7 uses the same text as a
    ''' malformed answer. Code -8 has no message of its own, so the code number itself is printed.
    ''' </summary>
    <Theory>
    <InlineData(-2, "Internal error <NET_NO_CONFIGURED_URL>")>
    <InlineData(-3, "Internal error <NET_INVALID_URL>: data")>
    <InlineData(-7, "Can not interpret the response from Server: data")>
    <InlineData(-8, "An unknown error has occurred: -8")>
    Public Sub Errors_MessageOfEachCode(ByVal code As Integer, ByVal message As String)
        Assert.Equal(message, cAppErr.GetErrMsg(New cAppUpdaterException(code, "data")))
    End Sub

    ''' <summary>
    ''' The Timeout and NameResolutionFailure messages embed the configured service address, not the
    ''' exception's text. SendFailure only names the status, and ServerProtocolViolation adds a
    ''' sentence.
    ''' </summary>
    <Theory>
    <InlineData(WebExceptionStatus.Timeout, "Timeout during Connection to Server http://localhost:18080/UpdateServices.asmx.")>
    <InlineData(WebExceptionStatus.TrustFailure, "The server certificate could not be validated")>
    <InlineData(WebExceptionStatus.NameResolutionFailure, "The name resolver service could not resolve the host name http://localhost:18080/UpdateServices.asmx. Please check the name.")>
    <InlineData(WebExceptionStatus.SendFailure, "Error during Communication with Server: SendFailure")>
    <InlineData(WebExceptionStatus.ServerProtocolViolation, "Error during Communication with Server: ServerProtocolViolation. The server response was not a valid HTTP response.")>
    Public Sub Errors_MessageOfEachWebStatus(ByVal status As WebExceptionStatus, ByVal message As String)
        Assert.Equal(message, cAppErr.GetErrMsg(New WebException("failure", status)))
    End Sub

    <Fact>
    Public Sub Errors_ProtocolErrorNamesTheHttpStatus()
        ' A real request to an unserved path on the local port raises a ProtocolError WebException
        ' with a response. The expected message names the status (NotFound) and keeps a trailing
        ' space.
        Dim failure As WebException = Assert.Throws(Of WebException)(Function() WebRequest.Create("http://localhost:18080/nothing").GetResponse())
        Assert.Equal("Error during Communication with Server. The response received from the server was complete but indicated a protocol-level error: NotFound ", cAppErr.GetErrMsg(failure))
    End Sub

    <Fact>
    Public Sub Certificate_OnlyAValidOneIsAccepted()
        Dim policy As New cCertificate()
        ' Only CertVALID is accepted. The first three arguments are Nothing here, and the result
        ' still depends on the problem code alone.
        Assert.True(policy.CheckValidationResult(Nothing, Nothing, Nothing, cCertificate.CertificateProblem.CertVALID))
        Assert.False(policy.CheckValidationResult(Nothing, Nothing, Nothing, cCertificate.CertificateProblem.CertCN_NO_MATCH))
    End Sub

    ''' <summary>
    ''' Against the installed 5.2.140, offering 5.1.0 is reported as up to date and stores "1".
    ''' Offering 5.3.200 reports an update, says the administrator requires it, and stores "0".
    ''' </summary>
    <Theory>
    <InlineData("5.1.0", "Your application is up-to-date", "", "1")>
    <InlineData("5.3.200", "An update of your PIMphony application has been detected", "The update of your application is required by your administrator.", "0")>
    Public Sub Check_AnswersInAdministratorMode(ByVal offered As String, ByVal title As String, ByVal question As String, ByVal updated As String)
        ProgramFixture.Offer(offered, "PIMphony-update.msi")
        cReq.CheckMandatoryData()
        Dim updater As New cAppUpdater(cAppUpdater.APP_ADMIN_MODE)
        updater.CheckForUpdates()
        ' The expected texts are read from the update manager's labels, together with the stored
        ' flag.
        Assert.Equal({title, question, updated}, {updater.oUpdateManager.lbTitleStatus.Text, updater.oUpdateManager.lbQuestion.Text, ProgramFixture.Setting("CSOnlineUpdateUpdated")})
        ' The form is disposed in each test so no window outlives it.
        updater.oUpdateManager.Dispose()
    End Sub

    <Theory>
    <InlineData("<Out><Result>ONLINE_UPDATE_ERROR</Result><Error>1</Error></Out>", 200, "The Server is not able to return a valid result. Error response from the Server: 1")>
    <InlineData("not xml", 200, "Can not interpret the response from Server: not xml")>
    <InlineData("", 503, "The Server is currently unable to handle the request due to a temporary overloading. Please, retry later.")>
    Public Sub Check_FailingServiceOrUnreadableAnswerIsReported(ByVal answer As String, ByVal status As Integer, ByVal message As String)
        ' Three failure cases: the server reports an error result with code 1, the body is not
        ' XML, and a 503 arrives with an empty body.
        cReq.CheckMandatoryData()
        Dim updater As New cAppUpdater()
        ' OneAnswer takes over the service port and Dialogs records the messages shown. Both are
        ' disposed before the form, so the usual service is running again when the test ends.
        Using service As New OneAnswer(answer, status), dialogs As New Dialogs()
            updater.CheckForUpdates()
            Assert.Equal({message}, dialogs.Messages)
        End Using
        updater.oUpdateManager.Dispose()
    End Sub

    <Fact>
    Public Sub Download_FileAlreadyThereWithTheRightMD5IsNotFetchedAgain()
        ' The correct file is placed in the update folder before the check, so its digest matches
        ' what is offered.
        Directory.CreateDirectory(ProgramFixture.UpdateDir)
        File.Copy(Path.Combine(ProgramFixture.ServiceFolder, "files", "PIMphony-update.msi"), Path.Combine(ProgramFixture.UpdateDir, "PIMphony-update.msi"))
        cReq.CheckMandatoryData()
        Dim updater As New cAppUpdater()
        updater.CheckForUpdates()
        updater.StartDownloadTask()
        ' The download runs in the background, so the test polls until the button reads Install.
        Assert.True(ProgramFixture.WaitFor(Function() updater.oUpdateManager.cmdMulti.Text = "Install"))
        ' No GET reaching the service proves that the existing file was kept rather than fetched
        ' again.
        Assert.False(ProgramFixture.Seen("GET "))
        updater.oUpdateManager.Dispose()
    End Sub

    <Fact>
    Public Sub Download_FileThereWithAWrongMD5IsReportedDeletedAndFetched()
        Dim file As String = Path.Combine(ProgramFixture.UpdateDir, "PIMphony-update.msi")
        Directory.CreateDirectory(ProgramFixture.UpdateDir)
        ' The content "damaged" cannot match the offered file's digest.
        IO.File.WriteAllText(file, "damaged")
        cReq.CheckMandatoryData()
        Dim updater As New cAppUpdater()
        updater.CheckForUpdates()
        ' Answering Yes to the delete question lets the download proceed.
        Using dialogs As New Dialogs(DialogResult.Yes)
            updater.StartDownloadTask()
            ' The DownloadComplete request marks the end of the fetch, so waiting for it avoids
            ' comparing a half-written file.
            Assert.True(ProgramFixture.WaitFor(Function() ProgramFixture.Seen("DownloadComplete")))
            Assert.Equal({"The specified file " & file & " is already downloaded. But it has an invalid digital signature. This may indicate that the cabinet file is corrupt. Would you like to delete it?"}, dialogs.Messages)
        End Using
        ' Equal digests show that the damaged file was replaced by the served one.
        Assert.Equal(ProgramFixture.MD5Of(Path.Combine(ProgramFixture.ServiceFolder, "files", "PIMphony-update.msi")), ProgramFixture.MD5Of(file))
        updater.oUpdateManager.Dispose()
    End Sub

    <Fact>
    Public Sub UpdateFolder_NotConfiguredIsReported()
        cReq.CheckMandatoryData()
        Dim updater As New cAppUpdater()
        ' The folder setting is emptied after the updater is built, and UpdateDirOK must still see
        ' the empty value.
        ProgramFixture.SetValues("OnlineUpdateUpdateDir=")
        Using dialogs As New Dialogs()
            ' UpdateDirOK's result is cast to DirectoryRes so it compares against the enum member.
            Assert.Equal(cAppUpdater.DirectoryRes.DIR_NO_CONFIGURED, CType(updater.UpdateDirOK(), cAppUpdater.DirectoryRes))
            Assert.Equal({"The update directory is not configured. Please, choose a directory to save the updates."}, dialogs.Messages)
        End Using
        updater.oUpdateManager.Dispose()
    End Sub

    <Fact>
    Public Sub Install_UnknownExtensionIsReported()
        ' The offered file name has no extension at all.
        ProgramFixture.Offer("5.3.200", "PIMphony-update")
        cReq.CheckMandatoryData()
        Dim updater As New cAppUpdater()
        updater.CheckForUpdates()
        Using dialogs As New Dialogs()
            Assert.Equal(cAppUpdater.APP_ERROR, updater.launchUpdate())
            Assert.Equal({"Could not launch the Installer, the file PIMphony-update has an unknown extension."}, dialogs.Messages)
        End Using
        updater.oUpdateManager.Dispose()
    End Sub

    <Fact>
    Public Sub Install_InstallerThatCannotStartIsAnError()
        ' No Dialogs scope is used here, so only the APP_ERROR return code is checked.
        ProgramFixture.Offer("5.3.200", "Setup.exe")
        cReq.CheckMandatoryData()
        Dim updater As New cAppUpdater()
        updater.CheckForUpdates()
        Assert.Equal(cAppUpdater.APP_ERROR, updater.launchUpdate())
        updater.oUpdateManager.Dispose()
    End Sub
End Class

''' <summary>
''' A service of the test's own in place of the stand-in, answering every call with one result
''' string, or with an HTTP status without a body; first, if asked, with a proxy's challenge (407).
''' </summary>
Public Class OneAnswer
    Implements IDisposable

    ''' <summary>
    ''' A single listener serves every request made while this object lives.
    ''' </summary>
    Private ReadOnly listener As New HttpListener()
    Private ReadOnly result As String
    Private ReadOnly status As Integer
    ''' <summary>
    ''' Not ReadOnly, because the challenge is cleared after it has been sent once.
    ''' </summary>
    Private challenge As Boolean

    Public Sub New(ByVal result As String, ByVal status As Integer, Optional ByVal challenge As Boolean = False)
        Me.result = result
        Me.status = status
        Me.challenge = challenge
        ' The fixture's service is stopped first so that only this listener answers on port 18080.
        ProgramFixture.StopService()
        ' The "+" wildcard accepts any host name on port 18080.
        listener.Prefixes.Add("http://+:18080/")
        listener.Start()
        ' Requests are accepted one at a time. Answer only starts listening again after the 407,
        ' so at most one normal answer follows.
        listener.BeginGetContext(AddressOf Answer, Nothing)
    End Sub

    Private Sub Answer(ByVal pending As IAsyncResult)
        Dim context As HttpListenerContext = listener.EndGetContext(pending)
        ' Only the first request gets the 407. The flag is cleared and listening resumes for the
        ' retry.
        If challenge Then
            challenge = False
            context.Response.StatusCode = 407
            context.Response.Close()
            listener.BeginGetContext(AddressOf Answer, Nothing)
            Return
        End If
        context.Response.StatusCode = status
        ' A body is written only for 200. Any other status closes the response with no content, as
        ' in the 503 case.
        If status = 200 Then
            Dim soap As XNamespace = "http://schemas.xmlsoap.org/soap/envelope/"
            Dim service As XNamespace = "http://updateserver.lormevan.example/UpdateServices/"
            ' The result goes in as text content of CheckForUpdateResult, so any markup in it is
            ' escaped and the client receives it as a string.
            Dim envelope As New XElement(soap + "Envelope", New XElement(soap + "Body",
                New XElement(service + "CheckForUpdateResponse", New XElement(service + "CheckForUpdateResult", result))))
            ' UTF8.GetBytes writes no byte-order mark, and the content type states utf-8.
            Dim bytes() As Byte = Text.Encoding.UTF8.GetBytes(envelope.ToString())
            context.Response.ContentType = "text/xml; charset=utf-8"
            context.Response.OutputStream.Write(bytes, 0, bytes.Length)
        End If
        context.Response.Close()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The listener closes before the fixture's service restarts, so the port is free again.
        listener.Close()
        ProgramFixture.StartService()
    End Sub
End Class
