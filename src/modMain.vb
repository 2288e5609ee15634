Imports cAppUpdaterLib

Imports LormevanModule.uTrace
Imports System.Windows.Forms
Imports System.Threading


''' <summary>
''' Entry point of the online update tool. It allows one running instance per Windows user, loads
''' the customization and leaves at once when CS use is off. Next it picks a path: the "now"
''' argument, an update required by the admin, or a schedule of a set number of days counted from
''' the last recorded check. When a check finds a new version, the update manager form runs as the
''' message loop. The check date is saved only after a successful check, and every exit closes the
''' log and calls Terminate.
''' </summary>
Module modMain
    ''' <summary>
    ''' The user name is appended at run time, so each Windows user gets a separate mutex and a
    ''' separate instance.
    ''' </summary>
    Private Const PREVIOUS_INSTANCE_MUTEXBASE As String = "MyaocPIMphonyOnlineUpdate"

    Sub Main()
        Dim oAppUpdater As cAppUpdater
        Dim retour As Integer
        Dim sCmdLine As String
        Dim sLastError As String
        Dim bUpdateNow As Boolean = False
        Dim bFirstStart As Boolean = False

        Try
            Dim bCreate As Boolean
            ' bCreate is False when another process of this user already holds a mutex with this
            ' name, and this run then returns before any tracing starts.
            Dim oMutex As System.Threading.Mutex = New System.Threading.Mutex(True, PREVIOUS_INSTANCE_MUTEXBASE + System.Environment.UserName, bCreate)
            If bCreate = False Then
                Return
            End If

            initTrace("aocUpdate.log", "OnlineTrace")

            ' Must run before the next line, which reads ShortName and the localizer to build the
            ' title.
            cCustomPIMphony.CustomizationRead()
            cCustomPIMphony.AppTitle() = cCustomPIMphony.localizer.GetString("1042={0} Online Update", cCustomPIMphony.ShortName)

            sCmdLine = Command()
            TraceInfo("Start Online Update : Arg " & sCmdLine)

            ' The comparison is case-sensitive, so only the exact argument "now" forces an update.
            ' Any other argument follows the schedule.
            If String.Compare(sCmdLine, "now") = 0 Then
                bUpdateNow = True
            End If

            cAppUpdater.createEventLog(cCustomPIMphony.ShortName)

            ' Leaves before cConfig is consulted. The Finally block still closes the log.
            If Not cCustomPIMphony.bIsUseCS() Then
                TraceInfo("Exit Aplication : CSUse = false")
                Return
            End If

            If cConfig.Enable Then

                Dim currentDate As DateTime = Now()

                'first start case set scheduler
                If Not cUtile.IsExist(CS_AOC_AOCPHONE_SETTINGS_KEY, CONFIG_ONLINEUPDATE_LASTUPDATE) Then
                    cUtile.SetValue(CS_AOC_AOCPHONE_SETTINGS_KEY, CONFIG_ONLINEUPDATE_LASTUPDATE, currentDate.ToFileTime().ToString())
                    cUtile.SetValue(CS_AOC_AOCPHONE_SETTINGS_KEY, CONFIG_ONLINEUPDATE_LASTUPDATEDISPLAY, currentDate.ToString("dd/MM/yyyy"))
                    bFirstStart = True
                End If

                ' The "now" path skips the Check mode and the schedule, calls no CheckForUpdates
                ' here and saves no date.
                If bUpdateNow Then
                    TraceVerbose("Update NOW, check mandatory data")
                    cReq.CheckMandatoryData()
                    TraceVerbose("Update NOW, check mandatory data is OK")

                    oAppUpdater = New cAppUpdater(cAppUpdater.APP_UPDATENOW)
                    TraceVerbose("Update NOW, check for updates")

                    TraceVerbose("Update NOW, show update management window")
                    ' Blocks until the update manager form closes.
                    Application.Run(oAppUpdater.oUpdateManager)
                    GC.KeepAlive(oMutex)

                Else

                    Dim nCheckConfig As Integer = cConfig.Check

                    ' Tested first, so an update required by the admin does not start a check
                    ' while the mode is Never or Undefined.
                    If nCheckConfig = cConfig.NEVER Or nCheckConfig = cConfig.UNDEFINED Then
                        TraceVerbose("Update, Never mode is activated")
                    ElseIf cConfig.IsUpdateRequiredByAdmin() And Not (nCheckConfig = cConfig.NEVER) Then
                        cReq.CheckMandatoryData()
                        TraceVerbose("Update, check for updates by admin")
                        oAppUpdater = New cAppUpdater(cAppUpdater.APP_ADMIN_MODE)
                        retour = oAppUpdater.CheckForUpdates()
                        If retour = cAppUpdater.APP_NEW_VERSION Then
                            Application.Run(oAppUpdater.oUpdateManager)
                            GC.KeepAlive(oMutex)
                        End If
                    ElseIf nCheckConfig = cConfig.MANUAL Then
                        TraceVerbose("Update, Manual mode is activated")
                    Else

                        ' In the remaining modes nCheckConfig is a number of days between checks.
                        Dim bScheduler As Boolean = False
                        If bFirstStart Then
                            TraceVerbose("Update, first start check")
                        Else
                            ' Only a positive day count sets a schedule. Otherwise only a first
                            ' start leads to a check.
                            If nCheckConfig > 0 Then
                                TraceVerbose("Update, check scheduler")
                                Dim sLastUpdate As String = cUtile.GetValue(CS_AOC_AOCPHONE_SETTINGS_KEY, CONFIG_ONLINEUPDATE_LASTUPDATE)

                                Try
                                    Dim lastDate As DateTime = System.DateTime.FromFileTime(CLng(sLastUpdate))
                                    ' Example: last check at 10:00 on the 1st with nCheckConfig 7
                                    ' gives a due time of 10:00 on the 8th. A run at 09:59 on the
                                    ' 8th logs "No time to check", and a run at 10:00 or later
                                    ' checks.
                                    Dim schedulerDate As DateTime = lastDate.AddDays(nCheckConfig)

                                    If currentDate.CompareTo(schedulerDate) >= 0 Then
                                        bScheduler = True
                                    Else
                                        TraceInfo("Update, No time to check")
                                    End If

                                Catch ex As Exception
                                    ' A stored value that CLng cannot parse ends the run without a
                                    ' check. The Finally block still runs.
                                    TraceError(ex, sLastUpdate, "SCHEDULER")
                                    Return
                                End Try
                            End If
                        End If

                        If bScheduler Or bFirstStart Then
                            TraceVerbose("Update, check mandatory data")
                            cReq.CheckMandatoryData()

                            TraceVerbose("Update, check for updates")
                            ' A first start builds the updater in APP_FIRSTSTART mode, and a
                            ' scheduled run uses the default constructor.
                            If bFirstStart Then
                                oAppUpdater = New cAppUpdater(cAppUpdater.APP_FIRSTSTART)
                            Else
                                oAppUpdater = New cAppUpdater()
                            End If

                            retour = oAppUpdater.CheckForUpdates()
                            If retour = cAppUpdater.APP_NEW_VERSION Then
                                Application.Run(oAppUpdater.oUpdateManager)
                                GC.KeepAlive(oMutex)
                            End If

                            ' The date is saved only on a new version or a success, so a failed
                            ' check is retried on the next run. After a new version, the save
                            ' happens once the form has closed.
                            If retour = cAppUpdater.APP_NEW_VERSION Or retour = cAppUpdater.APP_SUCCESS_OK Then
                                'sauvegarde de la date du checking
                                cUtile.SetValue(CS_AOC_AOCPHONE_SETTINGS_KEY, CONFIG_ONLINEUPDATE_LASTUPDATE, currentDate.ToFileTime().ToString())
                                cUtile.SetValue(CS_AOC_AOCPHONE_SETTINGS_KEY, CONFIG_ONLINEUPDATE_LASTUPDATEDISPLAY, currentDate.ToString("dd/MM/yyyy"))
                            ElseIf bFirstStart Then
                                ' A failed first check takes back the date set above, so the next
                                ' run is a first start again.
                                Dim oKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(CS_AOC_AOCPHONE_SETTINGS_KEY, True)
                                oKey.DeleteValue(CONFIG_ONLINEUPDATE_LASTUPDATE, False)
                                oKey.Close()
                            End If
                        End If
                    End If
                End If
                TraceInfo("End Online Update")
            Else
                TraceVerbose("Online Update is disabled")
            End If
        Catch oAppErr As cAppUpdaterException
            ' The updater's own errors go to the event log set up by createEventLog and are then
            ' shown to the user.
            sLastError = cAppErr.GetErrMsg(oAppErr)
            cAppUpdater.LogEvent(sLastError, EventLogEntryType.Error)
            cAppErr.showErr(sLastError)
        Catch e As Exception
            ' Any other error is traced with its stack and inner message, then shown, but it is
            ' not written to the event log.
            TraceError(e.Message)
            TraceError(e.StackTrace)
            If Not e.InnerException Is Nothing Then
                TraceError(e.InnerException.Message)
            End If

            sLastError = cAppErr.GetErrMsg(e)
            cAppErr.showErr(sLastError)
        Finally
            ' Runs on every exit, including the early Return statements above.
            cAppUpdater.LogClose()
            Terminate()
        End Try



    End Sub

End Module
