Imports System.IO
Imports System.Net
Imports System.Reflection

''' <summary>One test a job of the program, through its own classes as modMain and the forms join them.</summary>
<Collection("Program")>
Public Class JobTests
    Public Sub New()
        ProgramFixture.Install()
    End Sub

    ''' <summary>
    ''' Needs the same CheckMandatoryData call that the tests make before building a cAppUpdater.
    ''' Against the default offer, installed 5.2 build 140 is older than 5.3.200, so the check must
    ''' give APP_NEW_VERSION; the window is then shown already in its Download state for the caller
    ''' to drive.
    ''' </summary>
    Private Shared Function NewVersionWindow() As cAppUpdater
        cReq.CheckMandatoryData()
        Dim updater As New cAppUpdater()
        Assert.Equal(cAppUpdater.APP_NEW_VERSION, updater.CheckForUpdates())
        updater.oUpdateManager.Show()
        Return updater
    End Function

    <Fact>
    Public Sub UpdateNow_WindowShowsTheNewVersionOrThatTheClientIsUpToDate()
        cReq.CheckMandatoryData()
        ' With APP_UPDATENOW the window runs the check itself once shown, so the test pumps
        ' messages until cmdMulti appears, which marks the end of the search.
        Dim window As frmUpdManager = New cAppUpdater(cAppUpdater.APP_UPDATENOW).oUpdateManager
        window.Show()
        Assert.True(ProgramFixture.WaitFor(Function() window.cmdMulti.Visible))
        Assert.Equal({"Start update session", "Searching available update", "New version is found: 5.3.200",
                      "file name: PIMphony-update.msi", "file size: 24 KB"}, window.txtStatus.Lines)
        Assert.Equal("Download", window.cmdMulti.Text)
        Assert.Equal("An update of your PIMphony application has been detected", window.lbTitleStatus.Text)
        ' While a newer version is offered the setting stays "0"; the up-to-date case below turns
        ' it to "1".
        Assert.Equal("0", ProgramFixture.Setting("CSOnlineUpdateUpdated"))
        window.Close()

        ProgramFixture.Offer("5.2.140", "PIMphony-update.msi")
        window = New cAppUpdater(cAppUpdater.APP_UPDATENOW).oUpdateManager
        window.Show()
        ' cmdMulti stays hidden in this case, so the wait is on the title text instead.
        Assert.True(ProgramFixture.WaitFor(Function() window.lbTitleStatus.Text = "Your application is up-to-date"))
        Assert.False(window.cmdMulti.Visible)
        Assert.Equal("1", ProgramFixture.Setting("CSOnlineUpdateUpdated"))
        window.Close()
    End Sub

    <Fact>
    Public Sub Download_StoresTheVerifiedFileReportsItAndOffersInstall()
        Dim window As frmUpdManager = NewVersionWindow().oUpdateManager
        window.cmdMulti.PerformClick()
        Assert.True(ProgramFixture.WaitFor(Function() window.lbQuestion.Text = "Warning: this operation may stop your PIMphony application"))
        Assert.Equal("Install", window.cmdMulti.Text)
        Dim file As String = Path.Combine(ProgramFixture.UpdateDir, "PIMphony-update.msi")
        Assert.Equal(ProgramFixture.MD5Of(Path.Combine(ProgramFixture.ServiceFolder, "files", "PIMphony-update.msi")), ProgramFixture.MD5Of(file))
        Assert.True(ProgramFixture.WaitFor(Function() ProgramFixture.Seen("DownloadComplete -> ONLINE_DOWNLOADCOMPLETE_OK")))
        Assert.Equal(window.pbar.Maximum, window.pbar.Value)
        Assert.Equal("Now, you can install the update on your computer.", window.lbTitleStatus.Text)
        window.Close()
    End Sub

    <Theory>
    <InlineData("PIMphony-update.msi", "msiexec /i ""{0}""")>
    <InlineData("PIMphony-update.msp", "msiexec /p ""{0}"" REINSTALL=ALL REINSTALLMODE=omus")>
    Public Sub Install_StartsWindowsInstallerOnTheUpdate(ByVal fileName As String, ByVal commandLine As String)
        ' Offer copies the same stub .msi under the theory's name, so only the extension differs
        ' and it alone selects the expected command line.
        ProgramFixture.Offer("5.3.200", fileName)
        ' Removing the log first keeps the previous case's msiexec run from satisfying the wait
        ' below.
        File.Delete(ProgramFixture.MsiexecLog)
        Dim updater As cAppUpdater = NewVersionWindow()
        Assert.Equal(cAppUpdater.APP_SUCCESS_OK, updater.launchUpdate())
        ' For the .msp case this gives msiexec /p "<UpdateDir>/PIMphony-update.msp" REINSTALL=ALL
        ' REINSTALLMODE=omus.
        Dim expected As String = String.Format(commandLine, Path.Combine(ProgramFixture.UpdateDir, fileName))
        Assert.True(ProgramFixture.WaitFor(Function() File.Exists(ProgramFixture.MsiexecLog) AndAlso File.ReadAllText(ProgramFixture.MsiexecLog).Trim() = expected))
        updater.oUpdateManager.Close()
    End Sub

    <Fact>
    Public Sub UpdateFolder_AnUnusableOneIsReportedAndThePickedOneStored()
        ' A plain file as the parent makes the configured download folder impossible to create.
        Dim blocker As String = Path.Combine(ProgramFixture.Work, "a-file")
        File.WriteAllText(blocker, "")
        ProgramFixture.SetValues("OnlineUpdateUpdateDir=" & Path.Combine(blocker, "download"))
        Dim window As frmUpdManager = NewVersionWindow().oUpdateManager
        Dim picked As String = Directory.CreateDirectory(Path.Combine(ProgramFixture.Work, "picked")).FullName
        ' Dialogs answers the folder picker with OK, so this preset path is what the program
        ' receives as the user's choice.
        window.FolderBrowserDialog1.SelectedPath = picked
        ' The timer must be running before the click, because the message box and then the folder
        ' picker open modally on this thread while WaitFor pumps messages.
        Using dialogs As New Dialogs()
            window.cmdMulti.PerformClick()
            Assert.True(ProgramFixture.WaitFor(Function() cConfig.UpdatesDirectory = picked))
            Assert.Equal({"This folder path is invalid: " & Path.Combine(blocker, "download") & ". Please, choose another directory to save the updates."}, dialogs.Messages)
        End Using
        Assert.Equal(picked, window.cmdUpdateFolder.Text)
        ' The second click downloads into the folder that was just picked.
        window.cmdMulti.PerformClick()
        Assert.True(ProgramFixture.WaitFor(Function() File.Exists(Path.Combine(picked, "PIMphony-update.msi"))))
        window.Close()
    End Sub

    <Fact>
    Public Sub Cancel_RemindsHowToUpdateLaterAndCloses()
        Dim window As frmUpdManager = NewVersionWindow().oUpdateManager
        Using dialogs As New Dialogs()
            window.cmdCancel.PerformClick()
            Assert.True(ProgramFixture.WaitFor(Function() Not window.Visible))
            Assert.Equal({"You will be able to update your PIMphony application later by using the configuration menu: Online Update/Update Now."}, dialogs.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub Errors_UnreachableServiceEndsInItsMessageEventAndTrace()
        cReq.CheckMandatoryData()
        Dim updater As New cAppUpdater()
        ' Recording the trace length first lets TraceSince return only the lines this test adds.
        Dim trace As Long = ProgramFixture.TraceLength()
        ' The service is shared by the whole collection, so the Finally below restarts it even
        ' when an assertion fails.
        ProgramFixture.StopService()
        Try
            Using dialogs As New Dialogs()
                Assert.Equal(cAppUpdater.APP_ERROR, updater.CheckForUpdates())
                Dim message As String = "A connection with the server http://localhost:18080/UpdateServices.asmx could not be established. Please check your network or internet settings."
                Assert.Equal({message}, dialogs.Messages)
                Assert.True(ProgramFixture.EventLogHolds(ProgramFixture.EventLogFolder, message))
            End Using
            Assert.Contains("CheckForUpdateInternal() exception: System.Net.WebException", ProgramFixture.TraceSince(trace))
            Assert.Equal("0", ProgramFixture.Setting("CSOnlineUpdateUpdated"))
        Finally
            ProgramFixture.StartService()
        End Try
        ' The window was never shown, so it is disposed rather than closed.
        updater.oUpdateManager.Dispose()
    End Sub

    <Fact>
    Public Sub Errors_MissingOrMalformedInstallationDataIsReported()
        ' An empty value deletes Version from the Install key; the message then shows an empty
        ' field before ";140;LRM".
        ProgramFixture.SetValues("Version=")
        Dim missing As cAppUpdaterException = Assert.Throws(Of cAppUpdaterException)(Sub() cReq.CheckMandatoryData())
        Assert.Equal("Internal error <DATA_MANDATORY_INCOMPLETE>: Version(sMajorMinor,sBuild,sOperator) ;140;LRM", cAppErr.GetErrMsg(missing))

        ' "5.x" is present but not numeric, so the check fails on format and reports version and
        ' build joined as 5.x.140.
        ProgramFixture.SetValues("Version=5.x")
        Dim trace As Long = ProgramFixture.TraceLength()
        Dim malformed As cAppUpdaterException = Assert.Throws(Of cAppUpdaterException)(Sub() cReq.CheckMandatoryData())
        Assert.Equal("Internal error <DATA_MANDATORY_WRONG_FORMAT>: 5.x.140", cAppErr.GetErrMsg(malformed))
        Assert.Contains("[ERROR] DATA_MANDATORY_WRONG_FORMAT: 5.x.140", ProgramFixture.TraceSince(trace))
    End Sub

    <Fact>
    Public Sub RegisterUser_SendsTheCallersXmlAndReturnsTheAnswer()
        ' The web client is called directly, without cAppUpdater, to check that the caller's XML
        ' is passed through unchanged.
        Dim service As New WebRef.UpdateServices() With {.Url = cConfig.URL}
        Dim request As String = <RegisterUser_In version="1.0"><UserLastName>Martin</UserLastName></RegisterUser_In>.ToString()
        Assert.Equal("ONLINE_REGISTRATION_OK", New cResult(service.RegisterUser(request)).Result)
        Dim pending As IAsyncResult = service.BeginRegisterUser("<Other/>", Nothing, Nothing)
        Assert.Equal("ONLINE_REGISTRATION_ERROR", New cResult(service.EndRegisterUser(pending)).Result)
    End Sub

    <Fact>
    Public Sub Captions_ShowTheirTextWhenNoResourceHoldsTheKey()
        ' No resource holds these keys, so each caption must fall back to the text given with its
        ' key.
        Dim window As New frmpwd()
        Assert.Equal({"OK", "Cancel", "Please, enter your Internet access information "}, {window.cmdOK.Text, window.cmdCancel.Text, window.grpauthenticate.Text})
        Assert.Equal({"User name :", "Password  :", "Remember Password"}, {window.lblogin.Text, window.lbpwd.Text, window.ckrmind.Text})
        Assert.Equal("PIMphony Online Update", window.Text)
        window.Dispose()
    End Sub
End Class
