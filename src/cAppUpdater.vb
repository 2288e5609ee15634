''' <summary>
''' Runs an application update session: it asks the server through oUpdate whether a newer package
''' exists, downloads it on a background thread, verifies it by MD5 and starts its installer,
''' reporting each stage to the user interface through events. CheckForUpdates must run first,
''' because it stores the server reply in oCheckTaskRes and the reported size in mvarFileSize, which
''' DownloadTask, launchUpdate and UpdateDirOK then read. CheckForUpdateInternal repeats the server
''' call while a proxy demands authentication, taking credentials from the registry or a password
''' dialog. A shared event log, created by the constructors, records the session's steps, and
''' StartDownloadTask and StopDownloadTask manage the one download thread.
''' </summary>
Public Class cAppUpdater

    '==============================================================================
    'Events for User Interface 
    '==============================================================================
    Public Event EvtAppCheckStart(ByVal sMsg As String)
    ''' <summary>
    ''' Carries one of the STATE_ constants below; DownloadTask raises it with STATE_DOWNLOAD when a
    ''' freshly downloaded file fails its checksum.
    ''' </summary>
    Public Event EvtUpdateUI(ByVal state As Integer)
    Public Event EvtStartInstall(ByVal sMsg As String)
    ''' <summary>
    ''' DownloadTask raises its events on the download thread, because RaiseEvent calls handlers
    ''' synchronously; handlers that update controls therefore run off the UI thread.
    ''' </summary>
    Public Event EvtDownloadInCompleted(ByVal sMsg As String)
    Public Event EvtDownloadInProgress(ByVal percent As Integer)
    Public Event EvtDownloadStart()

    '==============================================================================
    'Define UI STATE 
    '==============================================================================
    Public Shared STATE_DOWNLOAD As Integer = 2
    Public Shared STATE_INSTALL As Integer = 3

    '=============================================================================================
    'Return value for checkUpdate and launchUpdate commands 
    '=============================================================================================
    Public Shared APP_ERROR As Integer = -1
    ''' <summary>
    ''' CheckForUpdates can return any of these four codes, while launchUpdate returns only
    ''' APP_SUCCESS_OK or APP_ERROR; APP_EXIT means the user cancelled the proxy password dialog.
    ''' </summary>
    Public Shared APP_SUCCESS_OK As Integer = 0
    Public Shared APP_NEW_VERSION As Integer = 1
    Public Shared APP_EXIT As Integer = 2

    '==============================================================================
    'Errors
    '==============================================================================
    Public Event EvtAppError(ByVal sError As String)
    Public Event EvtAppIsUpToDateVersion(ByVal sMsg As String)
    ''' <summary>
    ''' Despite its parameter names, CheckForUpdates passes three ready-formatted localized lines:
    ''' the version message, the file-name line and the size line, which is empty when the server
    ''' reports no size.
    ''' </summary>
    Public Event EvtAppNewerVersion(ByVal sVersion As String, ByVal filename As String, ByVal filesize As String)
    Public Event EvtUpdateQuestion(ByVal sMsg As String)
    Public Event EvtUpdateTitle(ByVal sMsg As String)

    '=============================================================================================
    'Update Mode
    'APP_NORMAL_MODE - user have launched the application via right click 'check for updates'
    'APP_ADMIN_MODE  - if the admin.ovr files is found into the update dir, user is obliged to 
    '                  download the new version
    'APP_UPDATENOW  - download silently the update.
    '=============================================================================================
    Public Shared APP_NORMAL_MODE As Integer = 1
    ''' <summary>
    ''' Within this class the mode changes two things: APP_ADMIN_MODE selects the
    ''' administrator-required question, and APP_FIRSTSTART suppresses the error dialog when no URL
    ''' is configured. APP_NORMAL_MODE is the default of mvariUpdateMode.
    ''' </summary>
    Public Shared APP_ADMIN_MODE As Integer = 2
    Public Shared APP_UPDATENOW As Integer = 3
    Public Shared APP_FIRSTSTART As Integer = 4

    '---------------------------------------------------------------------------
    'Directory Error :
    '---------------------------------------------------------------------------
    Enum DirectoryRes
        ''' <summary>
        ''' UpdateDirOK returns these values as Integer; it reports too little disk space with
        ''' DIR_NO_CONFIGURED as well.
        ''' </summary>
        DIR_OK = 0
        DIR_INVALID = 1
        DIR_NO_CONFIGURED = 2
        DIR_NO_ACCESS = 3
        DIR_NO_READONLY = 4
    End Enum

    ''' <summary>
    ''' Declared WithEvents so oUpdate_EvtDownloadInProgress is wired through Handles; the
    ''' constructors assign a cWebUpdate, and this class makes its check, size query, download and
    ''' completion calls through it.
    ''' </summary>
    Private WithEvents oUpdate As IUpdate

    Private thCheckTask As System.Threading.Thread
    Private thDownloadTask As System.Threading.Thread
    Private iRetryCheckAttempts As Integer = 3
    Private iRetryDownloadAttempts As Integer = 3
    ''' <summary>
    ''' Milliseconds StopDownloadTask waits for the aborted download thread before returning anyway.
    ''' </summary>
    Private Const TIMEWAITSTOP As Integer = 6000
    Private Const CNAME As String = "cAppUpdater"

    Public oUpdateManager As frmUpdManager

    ''' <summary>
    ''' Parsed reply of the last CheckForUpdates call; DownloadTask and launchUpdate read its file
    ''' name, update path and MD5 key, so they need a completed check first.
    ''' </summary>
    Private oCheckTaskRes As cResult
    ''' <summary>
    ''' Shared across instances; instance methods write to it without a null check, relying on the
    ''' constructors having called createEventLog.
    ''' </summary>
    Private Shared oEventlog As cEventLog

    Private mvariUpdateMode As Int32 = APP_NORMAL_MODE

    '=============================================================================================
    'file size
    '=============================================================================================
    Private mvarFileSize As Long = 0

    Public Shared Sub createEventLog(ByVal name As String)
        Try
            ' Only the first call creates the log; later calls, even with another name, keep the
            ' existing one. A failure is traced and leaves oEventlog Nothing.
            If (oEventlog Is Nothing) Then
                oEventlog = New cEventLog(name)
            End If
        Catch ex As Exception
            cTrace.TraceError(ex, "cAppUpdater createEventLog", cAppUpdaterException.APP_GENERAL_STRING)
        End Try
    End Sub


    Public ReadOnly Property UpdateMode() As Int32
        Get
            Return mvariUpdateMode
        End Get

    End Property


    Public Sub New()
        ' Both constructors create the shared log, the web updater and the manager form, handing
        ' Me to the form; this one keeps APP_NORMAL_MODE.
        createEventLog(cCustomPIMphony.ShortName)
        oUpdate = New cWebUpdate
        oUpdateManager = New frmUpdManager(Me)
    End Sub

    Public Sub New(ByVal iUpdateMode As Int32)
        createEventLog(cCustomPIMphony.ShortName)
        mvariUpdateMode = iUpdateMode
        oUpdate = New cWebUpdate
        oUpdateManager = New frmUpdManager(Me)
    End Sub

    Public Sub StartCheckTimer()
        ' The manager form must already exist, which both constructors ensure.
        oUpdateManager.trmCheckUpdate.Start()
    End Sub

    ''' <summary>
    ''' Validates cConfig.UpdatesDirectory before a download: an empty setting gives
    ''' DIR_NO_CONFIGURED, a missing folder is created, too little space also gives
    ''' DIR_NO_CONFIGURED, and access or path exceptions map to DIR_NO_ACCESS or DIR_INVALID. Each
    ''' failure is shown to the user before returning.
    ''' </summary>
    Public Function UpdateDirOK() As Integer
        Dim dirupdate As String = String.Empty
        Dim sError As String = String.Empty

        Try

            dirupdate = cConfig.UpdatesDirectory
            If (String.Compare(dirupdate, "") = 0) Then
                cAppErr.showErr(cCustomPIMphony.localizer.GetString("1038=The update directory is not configured. Please, choose a directory to save the updates."))
                Return DirectoryRes.DIR_NO_CONFIGURED
            End If

            ' Creating the folder can raise the exceptions caught below; for example, a path with
            ' illegal characters ends as DIR_INVALID.
            If (Not System.IO.Directory.Exists(dirupdate)) Then
                System.IO.Directory.CreateDirectory(dirupdate)
            End If

            'Check for disk space 
            System.IO.Path.GetDirectoryName(dirupdate)
            ' Example: with mvarFileSize at 50,000,000 and 30,000,000 bytes free the check fails.
            ' IsFreeSpace returns True on any query error, so only a successful measurement can
            ' block here.
            If (Not IsFreeSpace(dirupdate, mvarFileSize)) Then
                cAppErr.showErr(cCustomPIMphony.localizer.GetString("1060=Disk space required for the download exceeds available disk space. Please, choose another directory to save the updates."))
                Return DirectoryRes.DIR_NO_CONFIGURED
            End If

            Return DirectoryRes.DIR_OK

        Catch exu As System.UnauthorizedAccessException
            sError = cCustomPIMphony.localizer.GetString("1036=You have insufficient privileges to access this directory: {0}. Please, choose another directory to save the updates.", dirupdate)
            cAppErr.showErr(sError)
            Return DirectoryRes.DIR_NO_ACCESS
        Catch exs As System.Security.SecurityException
            sError = cCustomPIMphony.localizer.GetString("1036=You have insufficient privileges to access this directory: {0}. Please, choose another directory to save the updates.", dirupdate)
            cAppErr.showErr(sError)
            Return DirectoryRes.DIR_NO_ACCESS
        Catch ex As Exception
            sError = cCustomPIMphony.localizer.GetString("1037=This folder path is invalid: {0}. Please, choose another directory to save the updates.", dirupdate)
            cAppErr.showErr(sError)
            Return DirectoryRes.DIR_INVALID
        End Try
    End Function

    ''' <summary>
    ''' Runs on the thread from StartDownloadTask. It reuses a file already present whose MD5
    ''' matches; otherwise it downloads to the update directory and verifies the result. It then
    ''' reports completion through oUpdate and raises the completion, title and question events that
    ''' lead to the install. Errors are logged, shown and put in the title instead of propagating.
    ''' </summary>
    Private Sub DownloadTask()
        Dim bFileExists As Boolean = False
        Dim dirupdate As String = String.Empty
        Dim uPath As String
        Dim sMsg As String
        Dim sTitle As String
        Dim sQuestion As String

        Try
            'get update directory 
            dirupdate = cConfig.UpdatesDirectory

            'get the file path of the file to download
            uPath = CombineInUpdateDir(dirupdate, oCheckTaskRes.FileName)

            'check if the same file has already been downloaded
            If (System.IO.File.Exists(uPath)) Then
                ' A matching file skips the download entirely, so EvtDownloadStart is not raised
                ' and control goes straight to the completion messages.
                If (IsCheckSumOK(uPath, oCheckTaskRes.MD5Key)) Then
                    bFileExists = True
                Else
                    'the file has yet downloaded but it is not OK
                    'delete it 
                    sMsg = cCustomPIMphony.localizer.GetString("1040=The specified file {0} is already downloaded. But it has an invalid digital signature. This may indicate that the cabinet file is corrupt. Would you like to delete it?", uPath)
                    ' If the user answers No, the mismatching file stays and the download below
                    ' still targets the same path.
                    If (MessageBox.Show(sMsg, cCustomPIMphony.AppTitle, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes) Then
                        System.IO.File.Delete(uPath)
                    End If
                End If
            End If

            If (Not bFileExists) Then
                RaiseEvent EvtDownloadStart()

                sTitle = cCustomPIMphony.localizer.GetString("1045=Downloading...")
                RaiseEvent EvtUpdateTitle(sTitle)

                'start download 
                oUpdate.Download(oCheckTaskRes.UpdatePath, uPath)

                'the download is completed 
                If (IsCheckSumOK(uPath, oCheckTaskRes.MD5Key)) Then
                    Dim sRes As String
                    sRes = oUpdate.DownloadCompleted
                    cTrace.TraceInfo("S -> C : DownloadCompleted")
                    cTrace.TraceVerbose(sRes)
                    Dim oRes As New cResult(sRes)
                    ' A result other than DOWNLOAD_COMPLETE_OK is only traced; the completion
                    ' events below are still raised.
                    If (oRes.Result <> cResult.DOWNLOAD_COMPLETE_OK) Then
                        cTrace.TraceWarning("DownloadCompleted failed")
                    End If
                Else
                    ' A fresh file with a wrong checksum is logged as Information, and the user
                    ' may delete it. The title then reverts to the update-detected text and
                    ' STATE_DOWNLOAD is signalled, exiting without completion events.
                    sMsg = cCustomPIMphony.localizer.GetString("1039=The downloaded file {0} has an invalid digital signature. This may indicate that the cabinet file is corrupt", uPath)
                    oEventlog.Write(sMsg, EventLogEntryType.Information)
                    If (MessageBox.Show(sMsg, cCustomPIMphony.AppTitle, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes) Then
                        System.IO.File.Delete(uPath)
                    End If
                    sTitle = cCustomPIMphony.localizer.GetString("1043=An update of your {0} application has been detected", cCustomPIMphony.ShortName)
                    RaiseEvent EvtUpdateTitle(sTitle)
                    RaiseEvent EvtUpdateUI(STATE_DOWNLOAD)
                    Exit Sub
                End If
            End If

            'download is completed 
            sMsg = cCustomPIMphony.localizer.GetString("1006=Loading update is completed")

            oEventlog.Write(sMsg, EventLogEntryType.Information)

            sTitle = cCustomPIMphony.localizer.GetString("1046=Now, you can install the update on your computer.")

            '1048=Warning: this operation may stop your {0} application
            sQuestion = cCustomPIMphony.localizer.GetString("1048=Warning: this operation may stop your {0} application", cCustomPIMphony.ShortName)

            ' Event order: the completion message, then the install title, then the warning
            ' question.
            RaiseEvent EvtDownloadInCompleted(sMsg)
            RaiseEvent EvtUpdateTitle(sTitle)
            RaiseEvent EvtUpdateQuestion(sQuestion)

        Catch exd As System.IO.DirectoryNotFoundException
            '1038=The update directory is not configured. Please, choose a directory to save the updates.
            sMsg = cCustomPIMphony.localizer.GetString("1038=The update directory is not configured. Please, choose a directory to save the updates.")
            ' DirectoryNotFoundException derives from IOException, so its catch must stay above
            ' the IOException one or it would never be reached.
            oEventlog.Write((sMsg + vbCrLf + vbCrLf + exd.Message), EventLogEntryType.Error)
            cAppErr.showErr(sMsg)
            RaiseEvent EvtUpdateTitle(sMsg)
        Catch exu As System.UnauthorizedAccessException
            '1036=You have insufficient privileges to access this directory: {0}. Please, choose another directory to save the updates.
            sMsg = cCustomPIMphony.localizer.GetString("1036=You have insufficient privileges to access this directory: {0}. Please, choose another directory to save the updates.", dirupdate)
            oEventlog.Write((sMsg + vbCrLf + vbCrLf + exu.Message), EventLogEntryType.Error)
            cAppErr.showErr(sMsg)
            RaiseEvent EvtUpdateTitle(sMsg)
        Catch exw As System.Net.WebException
            ' the message error is extracted from the exception
            sMsg = cAppErr.GetErrMsg(exw)
            oEventlog.Write((sMsg + vbCrLf + vbCrLf + exw.Message), EventLogEntryType.Error)
            cAppErr.showErr(sMsg)
            RaiseEvent EvtUpdateTitle(sMsg)
        Catch uex As cAppUpdaterException
            sMsg = cAppErr.GetErrMsg(uex)
            oEventlog.Write((sMsg + vbCrLf + vbCrLf + uex.Message), EventLogEntryType.Error)
            cAppErr.showErr(sMsg)
            RaiseEvent EvtUpdateTitle(sMsg)

        Catch exs As System.Threading.ThreadAbortException
            sMsg = cAppErr.GetErrMsg(exs)
            oEventlog.Write((sMsg + vbCrLf + vbCrLf + exs.Message), EventLogEntryType.Error)
            ' Thread.Abort from StopDownloadTask sets AbortRequested; while it is set the message
            ' is logged but not shown. The runtime rethrows ThreadAbortException at the end of
            ' this catch, so the thread still ends.
            If ((Me.thDownloadTask.ThreadState And System.Threading.ThreadState.AbortRequested) = 0) Then
                cAppErr.showErr(sMsg)
                RaiseEvent EvtUpdateTitle(sMsg)
            End If
        Catch ios As System.IO.IOException
            sMsg = cAppErr.GetErrMsg(ios)
            oEventlog.Write((sMsg + vbCrLf + vbCrLf + ios.Message), EventLogEntryType.Error)
            ' The same rule applies to I/O errors, which include a missing or locked file met by
            ' IsCheckSumOK or the download.
            If ((Me.thDownloadTask.ThreadState And System.Threading.ThreadState.AbortRequested) = 0) Then
                cAppErr.showErr(sMsg)
                RaiseEvent EvtUpdateTitle(sMsg)
            End If
        Catch e As Exception
            sMsg = cAppErr.GetErrMsg(e)
            oEventlog.Write((sMsg + vbCrLf + vbCrLf + e.Message), EventLogEntryType.Error)
            cAppErr.showErr(sMsg)
            RaiseEvent EvtUpdateTitle(sMsg)
        End Try

    End Sub

    Public Sub StartDownloadTask()
        ' A new thread is built only when none exists or the previous one has finished, and it is
        ' started only if not running, so a call during a download is ignored. IsBackground keeps
        ' it from holding the process open at exit.
        If ((Me.thDownloadTask Is Nothing)) Then
            Me.thDownloadTask = New System.Threading.Thread(New System.Threading.ThreadStart(AddressOf DownloadTask))
        Else
            If (thDownloadTask.IsAlive = False) Then
                Me.thDownloadTask = New System.Threading.Thread(New System.Threading.ThreadStart(AddressOf DownloadTask))
            End If
        End If
        If (thDownloadTask.IsAlive = False) Then
            thDownloadTask.IsBackground = True
            thDownloadTask.Name = "Download Task"
            thDownloadTask.Priority = System.Threading.ThreadPriority.Lowest
            cTrace.TraceInfo("Start Download Task")
            thDownloadTask.Start()
        End If
    End Sub

    Public Sub StopDownloadTask()
        ' Does nothing when no thread exists or it has ended. Abort raises ThreadAbortException
        ' inside DownloadTask, and Join waits at most TIMEWAITSTOP, so this may return while the
        ' thread is still unwinding.
        If (Not (Me.thDownloadTask) Is Nothing) Then
            If ((Me.thDownloadTask.IsAlive = True)) Then
                cTrace.TraceInfo("Stop Download Task")
                cTrace.TraceInfo(("Waiting Thread to abort (" & Me.thDownloadTask.Name & ")"))
                Me.thDownloadTask.Abort()
                Me.thDownloadTask.Join(TIMEWAITSTOP)
                cTrace.TraceInfo("Thread is aborted")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Picks the installer by the downloaded file's extension, compared in lower case: .msi is
    ''' installed by msiexec /i, .msp is applied by msiexec /p with REINSTALL=ALL
    ''' REINSTALLMODE=omus, and .exe is started directly. It returns once the process starts,
    ''' without waiting. An empty extension shows an error; any other extension, or an exception,
    ''' returns APP_ERROR with at most a trace.
    ''' </summary>
    Public Function launchUpdate() As Integer
        Dim msg As String
        Dim updatePath As String
        Dim ext As String

        Try
            ext = System.IO.Path.GetExtension(oCheckTaskRes.FileName)

            If (ext = String.Empty) Then
                '1030=Could not launch the Installer, the file {0} has an unknown extension.
                msg = cCustomPIMphony.localizer.GetString("1030=Could not launch the Installer, the file {0} has an unknown extension.", oCheckTaskRes.FileName)
                cAppErr.showErr(msg)
            Else
                If (ext.ToLower() = ".msi") Then
                    '1007=Install the package {0}
                    msg = cCustomPIMphony.localizer.GetString("1007=Install the package {0}", oCheckTaskRes.FileName)
                    oEventlog.Write(msg, EventLogEntryType.Information)
                    updatePath = CombineInUpdateDir(cConfig.UpdatesDirectory, oCheckTaskRes.FileName)
                    ' The quotes keep a path with spaces, such as C:\My Updates\setup.msi, as one
                    ' msiexec argument.
                    updatePath = Chr(34) & updatePath & Chr(34)
                    System.Diagnostics.Process.Start("msiexec", ("/i " + updatePath))
                    Return APP_SUCCESS_OK
                End If

                If (ext.ToLower() = ".exe") Then
                    '1007=Install the package {0}
                    msg = cCustomPIMphony.localizer.GetString("1007=Install the package {0}", oCheckTaskRes.FileName)
                    oEventlog.Write(msg, EventLogEntryType.Information)
                    ' No quoting is needed here: Process.Start with a single file name takes the
                    ' whole string as the program path.
                    System.Diagnostics.Process.Start(CombineInUpdateDir(cConfig.UpdatesDirectory, oCheckTaskRes.FileName))
                    Return APP_SUCCESS_OK
                End If

                If (ext.ToLower() = ".msp") Then
                    '1007=Install the package {0}
                    msg = cCustomPIMphony.localizer.GetString("1007=Install the package {0}", oCheckTaskRes.FileName)
                    oEventlog.Write(msg, EventLogEntryType.Information)
                    updatePath = CombineInUpdateDir(cConfig.UpdatesDirectory, oCheckTaskRes.FileName)
                    updatePath = Chr(34) & updatePath & Chr(34)
                    System.Diagnostics.Process.Start("msiexec", ("/p " + updatePath + " REINSTALL=ALL REINSTALLMODE=omus"))
                    Return APP_SUCCESS_OK
                End If
            End If

            Return APP_ERROR
        Catch ex As Exception
            cTrace.TraceError(ex, oCheckTaskRes.FileName, "[LAUNCH APP]")
            Return APP_ERROR
        End Try

    End Function

    ''' <summary>
    ''' Opens a session in the event log, fetches the server reply through CheckForUpdateInternal
    ''' and stores it in oCheckTaskRes. A new version returns APP_NEW_VERSION after raising the
    ''' detail, title and question events. An up-to-date reply or one of three tolerated error codes
    ''' returns APP_SUCCESS_OK, as does any other server error once it has been shown. Exceptions
    ''' return APP_ERROR, or APP_EXIT when the proxy dialog was cancelled.
    ''' </summary>
    Public Function CheckForUpdates() As Integer
        Dim update_xml As String
        Dim sMsg As String
        Dim title As String
        Dim question As String
        Dim filesize As Long = 0
        Try

            '1000=Start update session
            'Log at the beginning each update session
            sMsg = cCustomPIMphony.localizer.GetString("1000=Start update session")
            oEventlog.Write(sMsg, EventLogEntryType.Information)
            RaiseEvent EvtAppCheckStart(sMsg)

            update_xml = CheckForUpdateInternal()

            oCheckTaskRes = New cResult(update_xml)

            If (oCheckTaskRes.Result = cResult.UPDATE_NEW_VERSION) Then
                Dim info As String = String.Empty
                Dim moredetail As String = String.Empty
                Dim detail As String = String.Empty
                ' InfoPath is saved under the more-info key both for a new version and for an
                ' up-to-date reply.
                cUtile.SetValue(CS_AOC_AOCPHONE_SETTINGS_KEY, CONFIG_ONLINEUPDATE_MOREINFO_KEY, oCheckTaskRes.InfoPath)
                filesize = oUpdate.GetDownloadFileInfo(oCheckTaskRes.UpdatePath)
                ' The size is treated as bytes; only a positive value updates mvarFileSize and
                ' adds the size line. Example: 2,048,000 is stored as is and shown as 2000 KB.
                ' Because filesize is Long, a fractional quotient such as 1.5 is rounded to a
                ' whole number.
                If (filesize > 0) Then
                    mvarFileSize = filesize
                    filesize = filesize / 1024
                    '1003=file size: {0} KB
                    detail = cCustomPIMphony.localizer.GetString("1003=file size: {0} KB", filesize)
                End If

                '1001=New version is found: {0}
                info = cCustomPIMphony.localizer.GetString("1001=New version is found: {0}", oCheckTaskRes.AvailableVersion)
                '1002=file name: {0}
                moredetail = cCustomPIMphony.localizer.GetString("1002=file name: {0}", oCheckTaskRes.FileName)

                sMsg = info + vbCrLf + moredetail + vbCrLf + detail
                oEventlog.Write(sMsg, EventLogEntryType.Information)

                title = cCustomPIMphony.localizer.GetString("1043=An update of your {0} application has been detected", cCustomPIMphony.ShortName)

                If (mvariUpdateMode = APP_ADMIN_MODE) Then
                    '1051=The update of your application is required by your administrator
                    question = cCustomPIMphony.localizer.GetString("1051=The update of your application is required by your administrator.")
                Else
                    '1044=The update is recommended
                    question = cCustomPIMphony.localizer.GetString("1044=The update is recommended")
                End If

                RaiseEvent EvtAppNewerVersion(info, moredetail, detail)
                RaiseEvent EvtUpdateTitle(title)
                RaiseEvent EvtUpdateQuestion(question)
                ' The ONLINEUPDATE_STATE_UPDATED flag is written as "0" here and in every
                ' exception path and as "1" when up to date; other server errors leave it
                ' unchanged.
                cUtile.SetValue(CS_AOC_AOCPHONE_SETTINGS_KEY, ONLINEUPDATE_STATE_UPDATED, "0")

                Return APP_NEW_VERSION

            ElseIf (oCheckTaskRes.Result = cResult.UPDATE_ISUPTODATE) Then
                cUtile.SetValue(CS_AOC_AOCPHONE_SETTINGS_KEY, CONFIG_ONLINEUPDATE_MOREINFO_KEY, oCheckTaskRes.InfoPath)

                '1004=Your application is up-to-date
                sMsg = cCustomPIMphony.localizer.GetString("1004=Your application is up-to-date")

                oEventlog.Write(sMsg, EventLogEntryType.Information)
                RaiseEvent EvtAppIsUpToDateVersion(sMsg)
                RaiseEvent EvtUpdateTitle(sMsg)
                cUtile.SetValue(CS_AOC_AOCPHONE_SETTINGS_KEY, ONLINEUPDATE_STATE_UPDATED, "1")

            ElseIf (oCheckTaskRes.Result = cResult.UPDATE_ERROR) Then
                ' These three error codes count as up to date: they get the same message, events
                ' and "1" flag as UPDATE_ISUPTODATE, but InfoPath is not saved.
                If (CDbl(oCheckTaskRes.iError) = cResult.CU_BRANCH_DEFINITION_AMBIGUITY) Or _
                    (CDbl(oCheckTaskRes.iError) = cResult.CU_CURRENT_MORE_RECENT) Or _
                    (CDbl(oCheckTaskRes.iError) = cResult.CU_NO_DEFINED_BRANCH) Then

                    '1004=Your application is up-to-date
                    sMsg = cCustomPIMphony.localizer.GetString("1004=Your application is up-to-date")

                    oEventlog.Write(sMsg, EventLogEntryType.Information)
                    RaiseEvent EvtAppIsUpToDateVersion(sMsg)
                    RaiseEvent EvtUpdateTitle(sMsg)
                    cUtile.SetValue(CS_AOC_AOCPHONE_SETTINGS_KEY, ONLINEUPDATE_STATE_UPDATED, "1")

                Else
                    ' Any other error code is shown to the user, and the method still falls
                    ' through to APP_SUCCESS_OK below.
                    cTrace.TraceError(cAppUpdaterException.APP_GENERAL_STRING & "oCheckTaskRes.iError: " & oCheckTaskRes.iError)

                    '1029=The Server is not able to return a valid result.
                    'Error response from the Server: ...
                    sMsg = cCustomPIMphony.localizer.GetString("1029=The Server is not able to return a valid result. Error response from the Server: {0}", oCheckTaskRes.iError)

                    oEventlog.Write(sMsg, EventLogEntryType.Error)
                    cAppErr.showErr(sMsg)
                End If

            End If
            ' Also reached when Result matches none of the three cases, in which case no event is
            ' raised.
            Return APP_SUCCESS_OK

        Catch exw As System.Net.WebException
            cUtile.SetValue(CS_AOC_AOCPHONE_SETTINGS_KEY, ONLINEUPDATE_STATE_UPDATED, "0")
            'get the error message from the WebException 
            sMsg = cAppErr.GetErrMsg(exw)
            oEventlog.Write(sMsg, EventLogEntryType.Error)
            cAppErr.showErr(sMsg)
            Return APP_ERROR

        Catch exa As cAppUpdaterException
            cUtile.SetValue(CS_AOC_AOCPHONE_SETTINGS_KEY, ONLINEUPDATE_STATE_UPDATED, "0")
            ' This code comes from CheckForUpdateInternal when the user cancels the proxy password
            ' dialog; it returns without logging or a message.
            If (exa.errCode = cAppUpdaterException.APP_EXIT) Then
                Return APP_EXIT
            Else
                'get the error message from the cAppUpdaterException 
                sMsg = cAppErr.GetErrMsg(exa)
                oEventlog.Write(sMsg, EventLogEntryType.Error)
                ' On first start a missing URL is only traced, so no error dialog appears, but
                ' APP_ERROR is still returned.
                If (exa.errCode = cAppUpdaterException.NET_NO_CONFIGURED_URL And mvariUpdateMode = APP_FIRSTSTART) Then
                    cTrace.TraceVerbose("Updater, first start - URL is misssing")
                Else
                    cAppErr.showErr(sMsg)
                End If

                Return APP_ERROR
            End If
        Catch exg As Exception
            cUtile.SetValue(CS_AOC_AOCPHONE_SETTINGS_KEY, ONLINEUPDATE_STATE_UPDATED, "0")
            'get the error message from the exception 
            sMsg = cAppErr.GetErrMsg(exg)
            oEventlog.Write(sMsg, EventLogEntryType.Error)
            cAppErr.showErr(sMsg)
            Return APP_ERROR
        End Try
    End Function

    Public Shared Sub LogEvent(ByVal msg As String, ByVal type As EventLogEntryType)
        ' Both shared helpers guard against a log that was never created, so they can be called
        ' before any constructor.
        If (Not (oEventlog) Is Nothing) Then
            oEventlog.Write(msg, type)
        End If
    End Sub

    Public Shared Sub LogClose()
        If (Not (oEventlog) Is Nothing) Then
            oEventlog.close()
        End If
    End Sub

    ''' <summary>
    ''' Configures cNet from cConfig, then calls oUpdate.CheckForUpdate in a loop that ends only by
    ''' returning the reply or throwing. Each pass that fails with HTTP 407 from the proxy sets
    ''' credentials and retries, and any other failure is rethrown to CheckForUpdates. pwdfrm lives
    ''' for the whole loop, so its fields carry over between passes, and it is disposed in Finally.
    ''' </summary>
    Private Function CheckForUpdateInternal() As String
        Dim ex As Net.WebException
        Dim pwdfrm As New frmpwd
        Dim nbAttempts As Integer = 0


        Try
            cNet.myURL = cConfig.URL
            cNet.myProxy = cConfig.Proxy
            ' A timeout of 0 or less leaves cNet.myReqTimeOut at its current value.
            If (cConfig.WebServiceTimeOut > 0) Then
                cNet.myReqTimeOut = cConfig.WebServiceTimeOut
            End If


            Do While True
                Try
                    nbAttempts += 1

                    Dim update_xml As String = oUpdate.CheckForUpdate()
                    cTrace.TraceInfo("S -> C : Check Update")
                    cTrace.TraceVerbose(update_xml)

                    ' After a successful call with the remember box ticked, the login and password
                    ' are saved. The password is encrypted with ProtectedData for the current
                    ' Windows user and stored as Base64, matching the Unprotect call below.
                    If (pwdfrm.ckrmind.Checked) Then
                        'save authorization parameters into Registry
                        cTrace.TraceVerbose("Check Update : save proxy settings")
                        cUtile.SetValue(CS_AOC_AOCPHONE_SETTINGS_KEY, CONFIG_ONLINEUPDATE_PROXY_REMIND_KEY, "1")
                        cUtile.SetValue(CS_AOC_AOCPHONE_SETTINGS_KEY, CONFIG_ONLINEUPDATE_PROXY_USER_KEY, pwdfrm.txtlogin.Text)
                        cUtile.SetValue(CS_AOC_AOCPHONE_SETTINGS_KEY, CONFIG_ONLINEUPDATE_PROXY_MDP_KEY, Convert.ToBase64String(System.Security.Cryptography.ProtectedData.Protect(System.Text.Encoding.UTF8.GetBytes(pwdfrm.txtpwd.Text), Nothing, System.Security.Cryptography.DataProtectionScope.CurrentUser)))
                    End If

                    Return update_xml

                Catch e As Net.WebException

                    cTrace.TraceVerbose("CheckForUpdateInternal() exception: " + e.ToString)
                    Dim rep As Net.HttpWebResponse
                    ' Finds the underlying WebException. A ProtocolError is used directly;
                    ' otherwise an inner WebException is taken, and any other inner exception is
                    ' wrapped in a new WebException that has no Response and so is rethrown below.
                    ' With no inner exception, the original is rethrown.
                    If (e.Status = System.Net.WebExceptionStatus.ProtocolError) Then
                        ex = e
                    ElseIf (Not (e.InnerException Is Nothing)) Then
                        If (Not (e.InnerException.GetType().ToString = "System.Net.WebException")) Then
                            ex = New Net.WebException(e.InnerException.Message)
                        Else
                            ex = CType(e.InnerException, System.Net.WebException)
                        End If
                    Else
                        Throw
                    End If


                    ' Each Throw in this catch rethrows e, the original exception, not ex. Only a
                    ' 407 ProxyAuthenticationRequired response leads to a retry.
                    If (Not (ex.Response Is Nothing)) Then
                        rep = CType(ex.Response, Net.HttpWebResponse)
                        If (rep.StatusCode = Net.HttpStatusCode.ProxyAuthenticationRequired) Then
                            Dim dlgres As DialogResult
                            cTrace.TraceVerbose("S -> C : Check Update - proxy authentification")
                            Dim lg As String = cUtile.GetValue(CS_AOC_AOCPHONE_SETTINGS_KEY, CONFIG_ONLINEUPDATE_PROXY_USER_KEY)
                            Dim mpd As String = cUtile.GetValue(CS_AOC_AOCPHONE_SETTINGS_KEY, CONFIG_ONLINEUPDATE_PROXY_MDP_KEY)
                            Try
                                ' The password is saved protected for this user; a value that does not unprotect counts as none.
                                mpd = System.Text.Encoding.UTF8.GetString(System.Security.Cryptography.ProtectedData.Unprotect(Convert.FromBase64String(mpd), Nothing, System.Security.Cryptography.DataProtectionScope.CurrentUser))
                            Catch
                                mpd = ""
                            End Try
                            Dim remind As String = cUtile.GetValue(CS_AOC_AOCPHONE_SETTINGS_KEY, CONFIG_ONLINEUPDATE_PROXY_REMIND_KEY)

                            ' Saved credentials are used only on the first attempt, and only when
                            ' the login, the password and the remember flag "1" are all present.
                            ' Example: saved values the proxy rejects lead to nbAttempts 2 on the
                            ' next failure, which forces the dialog.
                            If ((lg = "") Or (mpd = "") Or (remind <> "1") Or (nbAttempts >= 2)) Then
                                dlgres = pwdfrm.ShowDialog(oUpdateManager) ' must be shown in the main windows

                                If (dlgres = System.Windows.Forms.DialogResult.OK) Then
                                    ' On OK the typed credentials are used and the saved pair is
                                    ' cleared; they are written again only if the next call
                                    ' succeeds with the remember box ticked. A result other than
                                    ' OK or Cancel retries with unchanged credentials.
                                    cNet.myCredential = cConfig.GetCredential(pwdfrm.txtlogin.Text, pwdfrm.txtpwd.Text)
                                    cUtile.SetValue(CS_AOC_AOCPHONE_SETTINGS_KEY, CONFIG_ONLINEUPDATE_PROXY_USER_KEY, "")
                                    cUtile.SetValue(CS_AOC_AOCPHONE_SETTINGS_KEY, CONFIG_ONLINEUPDATE_PROXY_MDP_KEY, "")
                                ElseIf (dlgres = System.Windows.Forms.DialogResult.Cancel) Then
                                    ' Cancel ends the loop with APP_EXIT, which CheckForUpdates
                                    ' turns into its APP_EXIT return.
                                    Throw New cAppUpdaterException(cAppUpdaterException.APP_EXIT)
                                End If
                            Else
                                cTrace.TraceVerbose("S -> C : Check Update - use saved authentication settings " & lg)
                                cNet.myCredential = cConfig.GetCredential(lg, mpd)
                            End If
                        Else
                            Throw
                        End If
                    Else
                        Throw
                    End If


                End Try
            Loop
        Catch e As Exception
            Throw
        Finally
            pwdfrm.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Hashes the whole file with MD5, encodes the 16 bytes as Base64 and compares that text with
    ''' the expected key, so the key must be in the same Base64 form. A missing or locked file
    ''' throws to the caller, and the stream is closed in every case.
    ''' </summary>
    Private Function IsCheckSumOK(ByVal filename As String, ByVal checksum As String) As Boolean
        Dim fi As System.IO.FileStream = Nothing
        Dim oProvider As New System.Security.Cryptography.MD5CryptoServiceProvider
        Dim byt() As Byte
        Dim checksumFromFile As String

        Try
            fi = New System.IO.FileStream(filename, System.IO.FileMode.Open)
            byt = oProvider.ComputeHash(fi)
            checksumFromFile = Convert.ToBase64String(byt)
            If (checksum = checksumFromFile) Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Throw
        Finally
            If (Not (fi Is Nothing)) Then
                fi.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Returns dirupdate joined with filename, but only when the resolved path lies inside the
    ''' resolved update folder. Example: C:\Upd with setup.msi gives C:\Upd\setup.msi, while
    ''' ..\setup.msi resolves to C:\setup.msi and throws ArgumentException. An absolute name
    ''' elsewhere throws too, because Path.Combine returns it unchanged.
    ''' </summary>
    Private Shared Function CombineInUpdateDir(ByVal dirupdate As String, ByVal filename As String) As String
        Dim combined As String = System.IO.Path.Combine(dirupdate, filename)
        Dim basePath As String = System.IO.Path.GetFullPath(System.IO.Path.Combine(dirupdate, "."))
        Dim fullPath As String = System.IO.Path.GetFullPath(combined)
        ' The trailing separator stops a sibling path such as C:\Upd2\x from passing as a prefix
        ' match of C:\Upd.
        If (Not basePath.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString())) Then
            basePath = basePath & System.IO.Path.DirectorySeparatorChar
        End If
        If (Not fullPath.StartsWith(basePath, StringComparison.OrdinalIgnoreCase)) Then
            Throw New ArgumentException("Invalid update file name: " & filename)
        End If
        ' The unresolved combined path is returned; the full forms serve only the containment
        ' check.
        Return combined
    End Function

    Private Sub oUpdate_EvtDownloadInProgress(ByVal percent As Integer) Handles oUpdate.EvtDownloadInProgress
        ' Relays oUpdate's progress percentage unchanged to this class's subscribers.
        RaiseEvent EvtDownloadInProgress(percent)
    End Sub


    ''' <summary>
    ''' Reads FreeSpace of the WMI Win32_LogicalDisk whose DeviceID is the drive of diskname.
    ''' Example: D:\Updates has root D:\, trimmed to D:, giving the object path
    ''' win32_logicaldisk.deviceid="D:". Any failure to read the value returns True, so the space
    ''' check then passes instead of blocking.
    ''' </summary>
    Private Function IsFreeSpace(ByVal diskname As String, ByVal minSpace As Long) As Boolean
        Try
            Dim diskObjectPath As String = "win32_logicaldisk.deviceid="
            Dim root As String = System.IO.Path.GetPathRoot(diskname)
            Dim free As ULong
            Dim free_space As Long
            Dim logicalDisk As New System.Management.ManagementObject(diskObjectPath & ("""" + root.TrimEnd(System.IO.Path.DirectorySeparatorChar) + """"))
            free = DirectCast(logicalDisk.Item("FreeSpace"), ULong)
            free_space = Convert.ToInt64(free)
            ' Equal values pass: free space exactly equal to minSpace returns True.
            If (free_space >= minSpace) Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            Return True
        End Try
    End Function
End Class
