' Dialog that runs an application update through a cAppUpdater, which the form receives in its
' constructor and listens to through WithEvents. In update-now mode the constructor starts a
' timer, and its tick runs the update check. The updater then raises events that append status
' lines, advance the progress bar and retarget the single cmdMulti button. That button's Tag holds
' a cmdcapabilitie value that decides what both cmdMulti and Cancel do: download, install or just
' close. bDownloadInprogress is set by progress events and cleared on completion, and Cancel uses
' it to decide whether to ask before stopping a transfer.
Imports System.IO

Public Class frmUpdManager
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

    Public Sub New(ByRef newUpdater As cAppUpdater)
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Assigning the WithEvents field attaches all the oUpdate_ handlers below, so events
        ' raised from here on reach this form.
        oUpdate = newUpdater

        Me.Icon = cCustomPIMphony.AppIcon
        Me.Text = cCustomPIMphony.AppTitle
        '
        ' Remind button default
        '
        cmdMulti.Visible = False
        ' The Tag starts as cancel, so Cancel closes silently until the updater reports a newer
        ' version.
        cmdMulti.Tag = cmdcapabilitie.cancel
        '
        ' Language Independance
        '
        cCustomPIMphony.localizer.LocalizeForm(Me)

        '
        ' download directory
        '
        If (cConfig.UpdatesDirectory.Length <= 0) Then
            ' An empty setting ends with the new default path, the same result as the ElseIf
            ' branch for the old default. Any other path the user chose is kept.
            cConfig.UpdatesDirectory = cCustomPIMphony.AppDefaultUpdatePath
            cConfig.UpdatesDirectory = cCustomPIMphony.AppNewDefaultUpdatePath
        ElseIf cConfig.UpdatesDirectory = cCustomPIMphony.AppDefaultUpdatePath Then
            cConfig.UpdatesDirectory = cCustomPIMphony.AppNewDefaultUpdatePath
        End If
        cmdUpdateFolder.Text = cConfig.UpdatesDirectory
        ' Only update-now mode starts the check. Me.Update paints the form first, and the timer
        ' tick runs the check after the constructor returns.
        If oUpdate.UpdateMode = cAppUpdater.APP_UPDATENOW Then
            Me.Update()
            trmCheckUpdate.Start()
        End If
        Me.WindowState = System.Windows.Forms.FormWindowState.Normal
    End Sub

    Dim WithEvents oUpdate As cAppUpdater

    Private Const LABEL_RESPONSE_ERROR As String = "Error:"

    Public bRemind As Boolean = False
    Public bExitApp As Boolean = False
    ''' <summary>
    ''' This flag is true once a progress event arrives and false after completion. Cancel reads it
    ''' to choose between confirming and closing directly.
    ''' </summary>
    Private bDownloadInprogress As Boolean = False

#End Region

#Region "GUI helper"
#Region "Status text"

    ''' <summary>
    ''' This forwards to setStatusOperation, so these messages are appended to the status log, not
    ''' shown in the title label.
    ''' </summary>
    Public Sub setOperation(ByVal sMess As String)
        setStatusOperation(sMess)
    End Sub
    Public Sub setCurrentOperation(ByVal sMess As String)
        lbTitleStatus.Text = sMess
        Me.Update()
    End Sub

    Public Sub setStatusOperation(ByVal sMess As String)
        ' The first message goes in without a leading line break and every later one is added on a
        ' new line. In VB an empty string equals Nothing here, so an empty box also takes this
        ' branch.
        If txtStatus.Text = Nothing Then
            txtStatus.Text = sMess
        Else
            txtStatus.Text = txtStatus.Text + ControlChars.CrLf + sMess
        End If
        Me.Update()
    End Sub
#End Region

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Dim sMsgQuestion As String = String.Empty
        Dim sExitApp As String = String.Empty

        sExitApp = cCustomPIMphony.localizer.GetString("1049=You will be able to update your {0} application later by using the configuration menu: Online Update/Update Now.", cCustomPIMphony.ShortName)
        ' If a download is running, the user is asked to confirm. Answering No leaves the form
        ' open and the transfer going, while Yes stops the task, shows the reminder and closes. If
        ' the download has not started, or the Tag is install, the form shows the reminder and
        ' closes. The cancel and ok tags close without a message.
        If cmdMulti.Tag = cmdcapabilitie.download Then
            If bDownloadInprogress Then
                sMsgQuestion = cCustomPIMphony.localizer.GetString("1047=Are you sure you want to cancel the download?")
                If (MessageBox.Show(sMsgQuestion, cCustomPIMphony.AppTitle, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes) Then
                    oUpdate.StopDownloadTask()
                    MessageBox.Show(sExitApp, cCustomPIMphony.AppTitle, MessageBoxButtons.OK)
                    Me.Close()
                End If
            Else
                MessageBox.Show(sExitApp, cCustomPIMphony.AppTitle, MessageBoxButtons.OK)
                Me.Close()
            End If
        ElseIf cmdMulti.Tag = cmdcapabilitie.install Then
            MessageBox.Show(sExitApp, cCustomPIMphony.AppTitle, MessageBoxButtons.OK)
            Me.Close()
        Else
            Me.Close()
        End If
    End Sub

    Public Enum cmdcapabilitie
        download
        install
        cancel
        ok
    End Enum

    Private Sub StartDownloadTask()
        cmdUpdateFolder.Text = cConfig.UpdatesDirectory
        ' Only DIR_OK starts the download. Any other value opens the folder browser and
        ' stores the choice, and the user must press Download again.
        Dim uMode As Integer = oUpdate.UpdateDirOK()

        If (uMode = cAppUpdater.DirectoryRes.DIR_OK) Then
            oUpdate.StartDownloadTask()
        ElseIf (FolderBrowserDialog1.ShowDialog() = DialogResult.OK) Then
            cConfig.UpdatesDirectory = FolderBrowserDialog1.SelectedPath
            cmdUpdateFolder.Text = FolderBrowserDialog1.SelectedPath
        End If
    End Sub
    Private Sub cmdMulti_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdMulti.Click
        '
        ' <<<<<<<<<<<<<<<<<AUTOUPDATER>>>>>>>>>>>>>>>>>
        ' Change the capability of the button
        ' 
        ' from "update me now" to "cancel me goodby" 
        ' to "inform user to install me and cancel me" 

        If cmdMulti.Tag = cmdcapabilitie.download Then
            StartDownloadTask()
        ElseIf cmdMulti.Tag = cmdcapabilitie.install Then
            ' The form closes only on APP_SUCCESS_OK. Otherwise it stays open with the Install
            ' button available for another try.
            If oUpdate.launchUpdate() = cAppUpdater.APP_SUCCESS_OK Then
                Me.Close()
            End If
        End If
    End Sub
#End Region

#Region "AutoUpdater Driven events"
    Private Sub oUpdate_EvtAppError(ByVal sError As String) Handles oUpdate.EvtAppError
        setStatusOperation(LABEL_RESPONSE_ERROR & " " & sError)
    End Sub
    Private Sub oUpdate_EvtDownloadInCompleted(ByVal sMsg As String) Handles oUpdate.EvtDownloadInCompleted
        ' Filling to Maximum makes the bar look complete however many steps were performed.
        pbar.Value = pbar.Maximum
        setOperation(sMsg)
        bDownloadInprogress = False
        ' From now on cmdMulti launches the installer, and Cancel shows the reminder before
        ' closing.
        cmdMulti.Tag = cmdcapabilitie.install
        cmdMulti.Text = cCustomPIMphony.localizer.GetString("1009=Install")
        cmdMulti.Visible = True
    End Sub

    Private Sub oUpdate_EvtDownloadInProgress(ByVal percent As Integer) Handles oUpdate.EvtDownloadInProgress
        bDownloadInprogress = True
        ' PerformStep advances by the bar's Step value and ignores percent, so the bar's position
        ' depends on how many progress events arrive.
        pbar.PerformStep()
        cmdMulti.Visible = False
        lbQuestion.Text = ""
        ' The download folder cannot be changed once the transfer has started.
        If cmdUpdateFolder.Enabled = True Then
            cmdUpdateFolder.Enabled = False
        End If
        Me.Update()
    End Sub
    Public Sub oUpdate_EvtAppCheckStart(ByVal sMsg As String) Handles oUpdate.EvtAppCheckStart
        setStatusOperation(sMsg)
        setStatusOperation(cCustomPIMphony.localizer.GetString("1011=Searching available update"))
    End Sub

    Public Sub oUpdate_EvtAppNewerVersion(ByVal sVersion As String, ByVal filename As String, ByVal filesize As String) Handles oUpdate.EvtAppNewerVersion
        setOperation(sVersion)
        setStatusOperation(filename)
        setStatusOperation(filesize)
        ' With this Tag, the next cmdMulti click goes to StartDownloadTask and Cancel shows the
        ' reminder before closing.
        cmdMulti.Tag = cmdcapabilitie.download
        cmdMulti.Text = cCustomPIMphony.localizer.GetString("1008=Download")
        cmdMulti.Visible = True
        cmdMulti.Refresh()
    End Sub

    Private Sub cmdUpdateFolder_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdUpdateFolder.Click
        ' The stored folder is preselected only when it exists. An exception from a malformed path
        ' is ignored, so the dialog still opens with its own default.
        If cConfig.UpdatesDirectory <> String.Empty Then
            Try
                Dim curdir As New DirectoryInfo(cConfig.UpdatesDirectory)
                If curdir.Exists Then
                    FolderBrowserDialog1.SelectedPath = curdir.FullName
                End If
            Catch ex As Exception
            End Try
        End If
        If (FolderBrowserDialog1.ShowDialog() = DialogResult.OK) Then
            cConfig.UpdatesDirectory = FolderBrowserDialog1.SelectedPath
            cmdUpdateFolder.Text = FolderBrowserDialog1.SelectedPath
        End If
    End Sub

    Private Sub trmCheckUpdate_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles trmCheckUpdate.Tick
        ' Stopping first makes the tick run once, so the check is not re-entered while it runs or
        ' repeated afterwards.
        trmCheckUpdate.Stop()
        Me.Cursor = System.Windows.Forms.Cursors.WaitCursor
        ' On APP_EXIT the form closes. Any other result leaves it open showing whatever the
        ' updater's events reported.
        If oUpdate.CheckForUpdates() = cAppUpdater.APP_EXIT Then
            Me.Close()
        End If
        Me.Cursor = System.Windows.Forms.Cursors.Default
    End Sub

    Private Sub oUpdate_EvtAppIsUpToDateVersion(ByVal sMsg As String) Handles oUpdate.EvtAppIsUpToDateVersion
        setOperation(sMsg)
    End Sub
    Delegate Sub SetTextCallback(ByVal [text] As String)

    Private Sub SetTitleText(ByVal [text] As String)
        ' InvokeRequired required compares the thread ID of the
        ' calling thread to the thread ID of the creating thread.
        ' If these threads are different, it returns true.
        If Me.lbTitleStatus.InvokeRequired Then
            ' The method calls itself back through Invoke on the thread that owns the label.
            ' Invoke waits until that call has set the text.
            Dim d As New SetTextCallback(AddressOf SetTitleText)
            Me.Invoke(d, New Object() {[text]})
        Else
            Me.lbTitleStatus.Text = [text]
            Me.Update()
        End If
    End Sub

    Private Sub oUpdate_EvtUpdateTitle(ByVal sMsg As String) Handles oUpdate.EvtUpdateTitle
        ' Unlike the other handlers, which touch controls directly, this one goes through
        ' SetTitleText, so a title event raised off the UI thread still updates the label on the
        ' UI thread.
        SetTitleText(sMsg)
    End Sub

    Private Sub oUpdate_EvtUpdateQuestion(ByVal sMsg As String) Handles oUpdate.EvtUpdateQuestion
        lbQuestion.Text = sMsg
        Me.Update()
    End Sub

    Private Sub oUpdate_EvtDownloadStart() Handles oUpdate.EvtDownloadStart
    End Sub
    Private Sub oUpdate_EvtUpdateUI(ByVal state As Integer) Handles oUpdate.EvtUpdateUI
        ' Only STATE_DOWNLOAD is acted on: it shows cmdMulti and resets the bar to Minimum before
        ' a new transfer. Other states are ignored.
        Select Case state
            Case cAppUpdater.STATE_DOWNLOAD
                cmdMulti.Visible = True
                pbar.Value = pbar.Minimum
                Me.Update()
        End Select
    End Sub
#End Region

End Class
