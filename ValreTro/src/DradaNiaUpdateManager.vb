' Finds, downloads and installs updates for a configured set of programs and their catalog
' databases, and reports each step through events. CheckUpdates and InstallUpdates return at once
' and run their private workers on thread-pool threads. Each worker holds the Shared Install_LOCK
' for its main work, so checks and installs from any manager in the process run one at a time. A
' check compares online versions with installed ones, creates a BITS download job and a stored
' DradaNiaUpdate for each newer version, and deletes outdated ones. It then rebuilds the lists of
' program names with found or ready updates, which UpdatesExist and UpdatesAreReadyToInstall read.
' An install starts a separate host executable, completes transferred downloads and installs
' completed ones until nothing is pending, then closes the host.
Imports System.ComponentModel
Imports System.IO
Imports SharpBits.Base
Imports System.Threading


''' <summary>
''' Deriving from MarshalByRefObject makes a caller in another application domain hold a proxy to
''' this instance rather than a copy, so its calls, flags and event subscriptions all reach this one
''' object.
''' </summary>
<Serializable()> Public Class DradaNiaUpdateManager
    Inherits MarshalByRefObject

    ''' <summary>
    ''' The locks are Shared while the flags they guard belong to each instance, so the locks
    ''' serialize work across every manager in the process. Where locks nest, Install_LOCK is taken
    ''' first and Checking_LOCK or Updates_LOCK inside it. Keep that order to avoid deadlock.
    ''' </summary>
    Private Shared ReadOnly Checking_LOCK As New Object()
    ''' <summary>
    ''' True while a check is running for this instance. It is claimed and cleared only under
    ''' Checking_LOCK, so two waiting checks cannot both see it False and start together.
    ''' </summary>
    Private _checking As Boolean
    ''' <summary>
    ''' Becomes True once any update installed by this instance reports that it needs a restart.
    ''' Nothing in this file resets it, so it carries into later runs and into each
    ''' InstallationFinished.
    ''' </summary>
    Private _restartRequired As Boolean
    Private Shared ReadOnly Install_LOCK As New Object()
    Private Shared ReadOnly Updates_LOCK As New Object()
    ''' <summary>
    ''' Distinct program names whose updates are ready, or whose transferred download was just
    ''' completed. CheckExistingUpdates rebuilds it from scratch, a finished install prunes it, and
    ''' every access happens under Updates_LOCK.
    ''' </summary>
    Private _programNamesForReadyToInstallUpdates As New List(Of String)
    ''' <summary>
    ''' Distinct program names with any update still pending, ready or not. Only
    ''' CheckExistingUpdates changes it, so it reflects the state at the last check.
    ''' </summary>
    Private _programNamesForFoundUpdates As New List(Of String)
    ''' <summary>
    ''' True from the start of an install run until it ends. CancelInstallation reads it to decide
    ''' between flagging the run and raising the cancel event itself, and a check raises no
    ''' UpdatesReadyToInstall while it is set.
    ''' </summary>
    Private _installStarted As Boolean
    ''' <summary>
    ''' Set by CancelInstallation and polled before each update and after each pass. Each install
    ''' run resets it first, so a stale request cannot stop a new run.
    ''' </summary>
    Private _cancelInstall As Boolean

    ''' <summary>
    ''' Every event except those raised by ExitApplication, ShowUpdatesList and CancelInstallation
    ''' with nothing running is raised from a worker thread, so UI handlers must marshal to their
    ''' own thread.
    ''' </summary>
    Public Event InstallationStarted As InstallationStartedEventHandler
    Public Event InstallationStatusChanged As InstallationStatusChangedEventHandler
    Public Event InsatallationCanceled As InsatallationCanceledEventHandler
    Public Event InstallationFinished As InstallationFinishedEventHandler
    Public Event UpdatesReadyToInstall As UpdatesReadyToInstallEventHandler
    ''' <summary>
    ''' Starts at the Date default, far in the past, so the first check that finds ready updates
    ''' always passes the 45-second limit in CheckExistingUpdates.
    ''' </summary>
    Private _UpdatesReadyToInstallLastFired As Date
    Public Event CheckingUpdates As CheckingUpdatesEventHandler
    Public Event FinishedCheckingUpdates As FinishedCheckingUpdatesEventHandler
    Public Event ApplicationExitRequested As ApplicationExitRequestedEventHandler
    Public Event ErrorCheckingUpdates As ErrorCheckingUpdatesEventHandler
    Public Event ShowUpdatesListRequested As ShowUpdatesListRequestedEventHandler

    ''' <summary>
    ''' Used only to run _CheckUpdates asynchronously through BeginInvoke.
    ''' </summary>
    Public Delegate Sub CheckUpdatesDelegate(ByVal waitIfAlreadyChecking As Boolean)
    Public Delegate Sub InstallationStartedEventHandler(ByVal programName As String)
    Public Delegate Sub InstallationStatusChangedEventHandler(ByVal programName As String, ByVal updateName As String, ByVal version As String, ByVal status As String)
    Public Delegate Sub InsatallationCanceledEventHandler(ByVal programName As String)
    Public Delegate Sub InstallationFinishedEventHandler(ByVal programName As String, ByVal restartRequired As Boolean)
    ''' <summary>
    ''' Private, because only InstallUpdates starts _InstallUpdates, through BeginInvoke.
    ''' </summary>
    Private Delegate Sub InstallUpdatesDelegate(ByVal programName As String)
    Public Delegate Sub UpdatesReadyToInstallEventHandler(ByVal programNames() As String)
    Public Delegate Sub CheckingUpdatesEventHandler()
    Public Delegate Sub FinishedCheckingUpdatesEventHandler()
    Public Delegate Sub ApplicationExitRequestedEventHandler()
    Public Delegate Sub ErrorCheckingUpdatesEventHandler(ByVal errorMessage As String)
    Public Delegate Sub ShowUpdatesListRequestedEventHandler()

    ''' <summary>
    ''' These two methods only raise events, letting a caller holding a proxy ask whoever handles
    ''' them to exit or show the update list.
    ''' </summary>
    Public Sub ExitApplication()
        RaiseEvent ApplicationExitRequested()
    End Sub
    Public Sub ShowUpdatesList()
        RaiseEvent ShowUpdatesListRequested()
    End Sub
    Public Overrides Function InitializeLifetimeService() As Object
        ' Maintain a perpetual lease.
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns True only when at least one stored update is ready to install and no running process
    ''' matches the close-before-install process name or window title of any ready update. Holding
    ''' Install_LOCK makes the call wait while a check or install is running. On any exception it
    ''' logs to the event log and returns False.
    ''' </summary>
    Public Function ProgramsToBeUpdatedAreNotRunning() As Boolean
        Dim found, noneReady As Boolean
        found = False
        noneReady = True

        Try
            SyncLock Install_LOCK
                Dim allUpdates As DradaNiaUpdates = Me.Updates()
                Dim updatesCount As Integer = allUpdates.Count
                Dim update As DradaNiaUpdate
                Dim dotPosition, i As Integer
                Dim processName, baseProcessName, appTitleLike As String
                Dim runningName, compareName As String
                Dim appRunning As Boolean = False

                appRunning = False
                noneReady = True

                For i = 0 To updatesCount - 1
                    update = allUpdates.GetUpdate(i)
                    If update.InstallState = DradaNiaUpdate.INSTALL_STATE.INSTALL_STATE_READY Then
                        noneReady = False
                        processName = update.CloseBeforeInstallProcessName.Trim()
                        ' InStrRev gives the 1-based position of the last dot, or 0 when there is
                        ' none, so "Editor.exe" yields the base name "Editor" and "Editor" stays
                        ' as it is.
                        dotPosition = InStrRev(processName, ".")
                        If dotPosition > 0 Then
                            baseProcessName = Left(processName, dotPosition - 1)
                        Else
                            baseProcessName = processName
                        End If
                        appTitleLike = update.CloseBeforeInstallAppTitleLike()

                        If processName.Length > 0 Then
                            'Check for running processes by name
                            For Each p As Process In System.Diagnostics.Process.GetProcesses()
                                runningName = p.ProcessName
                                ' Process names normally come without ".exe". A running name that
                                ' contains a dot is compared with the full configured name, and
                                ' one without a dot with the base name. With "Editor.exe"
                                ' configured, a running "Editor" compares "editor" with "editor"
                                ' and counts as running.
                                dotPosition = InStr(runningName, ".")
                                If dotPosition > 0 Then
                                    compareName = processName
                                Else
                                    compareName = baseProcessName
                                End If
                                If runningName.ToLower() = compareName.ToLower() Then
                                    appRunning = True
                                    Exit For
                                End If
                            Next
                        Else
                            ' The window title is checked only when no process name is configured.
                            ' It is a case-insensitive substring match, and an update with neither
                            ' a name nor a title never counts as running.
                            If appTitleLike.Length > 0 Then
                                'Check for running processes by window title
                                For Each p As Process In System.Diagnostics.Process.GetProcesses()
                                    If p.MainWindowTitle.IndexOf(appTitleLike, 0, StringComparison.CurrentCultureIgnoreCase) > -1 Then
                                        appRunning = True
                                        Exit For
                                    End If
                                Next
                            End If
                        End If
                    End If
                    ' One running program is enough to make the answer False, so the remaining
                    ' updates are not scanned.
                    If appRunning Then Exit For
                Next

                ' Ready updates with nothing running give True. With no ready update at all,
                ' noneReady stays True and the answer is False even though nothing runs.
                If Not appRunning And (Not noneReady) Then
                    found = True
                End If
            End SyncLock

        Catch ex As Exception
            WriteToEventLog("Error in AllUpdatesAreReadyAndProgramsAreNotRunning procedure: " & ex.Message, "ValreTro.dll", EventLogEntryType.Error, "ValreTro")
        End Try

        Return found

    End Function

    ''' <summary>
    ''' Every call returns what DradaNiaUpdates.Instance gives, and all the other methods here reach
    ''' the update store through this one call.
    ''' </summary>
    Friend Function Updates() As DradaNiaUpdates
        Return DradaNiaUpdates.Instance()
    End Function

    Public Function TestWebService() As String
        Return modMisc.TestWebService()
    End Function
    ''' <summary>
    ''' Builds a snapshot of every stored update as program, update name, version and a display
    ''' status. It takes no lock, so it can run during a check or install and may see states change
    ''' between updates. If reading any update throws, the loop stops and the statuses collected so
    ''' far are returned.
    ''' </summary>
    Public Function GetUpdateStatuses() As List(Of DradaNiaUpdateStatus)
        Dim allUpdates As DradaNiaUpdates = Me.Updates()
        Dim updatesCount As Integer = allUpdates.Count
        Dim update As DradaNiaUpdate
        Dim updateStatus As DradaNiaUpdateStatus
        Dim i As Integer
        Dim statuses As New List(Of DradaNiaUpdateStatus)

        For i = 0 To updatesCount - 1
            Try
                update = allUpdates.GetUpdate(i)
                updateStatus = New DradaNiaUpdateStatus()

                updateStatus.ProgramName = update.ProgramName
                updateStatus.UpdateName = update.UpdateName
                updateStatus.Version = update.Version

                ' The install state decides the text first, and the download state is used only
                ' while the install is not ready. A state not listed, such as canceled, leaves
                ' Status as a new DradaNiaUpdateStatus starts it.
                Select Case update.InstallState
                    Case DradaNiaUpdate.INSTALL_STATE.INSTALL_STATE_NOT_READY
                        Select Case update.DownloadState
                            Case DradaNiaUpdate.DOWNLOAD_STATE.DL_STATE_ERROR
                                updateStatus.Status = "Error"
                            Case DradaNiaUpdate.DOWNLOAD_STATE.DL_STATE_TRANSFERRED, DradaNiaUpdate.DOWNLOAD_STATE.DL_STATE_ACKNOWLEDGED, DradaNiaUpdate.DOWNLOAD_STATE.DL_STATE_COMPLETED
                                updateStatus.Status = "Downloaded"
                            Case Else
                                ' If the percentage carries a fraction, CInt rounds it to the
                                ' nearest whole number, so 42.7 shows as "Downloading (43%)".
                                updateStatus.Status = "Downloading (" & CInt(update.DownloadPercentage).ToString() & "%)"
                        End Select
                    Case DradaNiaUpdate.INSTALL_STATE.INSTALL_STATE_ERROR
                        updateStatus.Status = "Error"
                    Case DradaNiaUpdate.INSTALL_STATE.INSTALL_STATE_INSTALLED
                        If update.RestartRequired Then
                            updateStatus.Status = "Needs Restart"
                        Else
                            updateStatus.Status = "Installed"
                        End If
                    Case DradaNiaUpdate.INSTALL_STATE.INSTALL_STATE_READY
                        updateStatus.Status = "Downloaded"
                    Case DradaNiaUpdate.INSTALL_STATE.INSTALL_STATE_STARTED
                        updateStatus.Status = "Installing"
                End Select
                statuses.Add(updateStatus)
            Catch
                Exit For
            End Try
        Next

        allUpdates = Nothing
        Return statuses

    End Function

    ''' <summary>
    ''' Worker behind CheckUpdates. It first claims _checking. If a check is already running, it
    ''' either raises ErrorCheckingUpdates and returns without touching the flag, or polls once a
    ''' second until it can claim the flag. With the flag held, it purges the store, looks for new
    ''' updates and then re-reads the existing ones, all under Install_LOCK.
    ''' </summary>
    Private Sub _CheckUpdates(ByVal waitIfAlreadyChecking As Boolean)
        Dim canCheck As Boolean = False
        Dim allUpdates As DradaNiaUpdates

        SyncLock Checking_LOCK
            If Not _checking Then
                _checking = True
                canCheck = True
            Else
                If Not waitIfAlreadyChecking Then
                    RaiseEvent ErrorCheckingUpdates("The background updater is currently busy checking updates. Try again later.")
                    Exit Sub
                End If
            End If
        End SyncLock

        ' canCheck turns True only on the pass where this thread itself set _checking, because the
        ' test and the set happen under the same lock.
        Do Until canCheck
            System.Threading.Thread.Sleep(1000)

            SyncLock Checking_LOCK
                canCheck = Not _checking
                If Not _checking Then
                    _checking = True
                End If
            End SyncLock
        Loop

        ' Install_LOCK keeps the check from overlapping an install. Checking_LOCK is taken inside
        ' it below, which keeps the documented lock order.
        SyncLock Install_LOCK
            RaiseEvent CheckingUpdates()

            Try
                allUpdates = Me.Updates()
                allUpdates.Purge()
                ' New updates are created before the existing ones are scanned, so their program
                ' names land in the found list of this same check. An exception from
                ' CheckForNewUpdates skips CheckExistingUpdates, and the name lists keep their
                ' previous contents.
                CheckForNewUpdates()
                CheckExistingUpdates()
                allUpdates = Nothing
            Catch ex As Exception
                WriteToEventLog("Error checking updates: " & ex.Message, "ValreTro.dll", EventLogEntryType.Error, "ValreTro")
                RaiseEvent ErrorCheckingUpdates("Error checking updates: " & ex.Message)
            End Try
            ' The flag is cleared before FinishedCheckingUpdates, so a handler that calls
            ' CheckUpdates again is accepted; its worker then waits on Install_LOCK until this
            ' check has released it.
            SyncLock Checking_LOCK
                _checking = False
            End SyncLock
            RaiseEvent FinishedCheckingUpdates()
            System.GC.Collect()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Returns at once, and results and errors reach the caller only through events. Delegate
    ''' BeginInvoke is supported only on .NET Framework. By default another busy check is reported
    ''' as an error rather than waited for.
    ''' </summary>
    Public Sub CheckUpdates(Optional ByVal waitIfAlreadyChecking As Boolean = False)
        Dim invoker As New CheckUpdatesDelegate(AddressOf _CheckUpdates)
        invoker.BeginInvoke(waitIfAlreadyChecking, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Worker behind InstallUpdates. An empty programName means every stored update. It holds
    ''' Install_LOCK for the whole run, so it waits for any check or other install to finish first.
    ''' It starts the host process, resets canceled updates to ready, then repeats passes until
    ''' nothing needs work or a cancel is requested, closes the host and raises the cancel or finish
    ''' event.
    ''' </summary>
    Private Sub _InstallUpdates(ByVal programName As String)
        SyncLock Install_LOCK
            Dim allUpdates As DradaNiaUpdates
            Dim updateList As DradaNiaUpdate()
            Dim bitsDownloadManager As BitsManagerSvr
            Dim exePath As String
            Dim updatesPath As String
            Dim installFinished As Boolean
            Dim updateProgramName As String
            Dim programToStart As Process = Nothing

            ' Both flags are set before any slow step. A CancelInstallation made while this run
            ' still waited for Install_LOCK saw _installStarted False, raised its own cancel event
            ' and did not stop this run.
            _cancelInstall = False
            _installStarted = True

            bitsDownloadManager = BitsManagerSvr.Instance()
            bitsDownloadManager.GetJobs(True)
            ' Downloads for the target program, or for all programs when the name is empty, are
            ' raised to foreground priority so they finish sooner during the install. A canceled
            ' run lowers them again at the end.
            RaiseUpdateDownloadPriorities(programName)
            installFinished = False
            allUpdates = Me.Updates()
            Dim oneUpdateInstalled As Boolean = False

            ' CodeBase is a URI ("file:///C:/App/ValreTro.dll"), so its local path gives the folder.
            updatesPath = Path.GetDirectoryName(New Uri(Reflection.Assembly.GetExecutingAssembly().GetName().CodeBase).LocalPath)
            exePath = Path.Combine(updatesPath, "ZenmeLor.exe")

            ' Fallback when the host is not next to this assembly: three folders up, then into the
            ' host's Debug output. For example "C:\Src\ValreTro\bin\Debug" becomes "C:\Src", then
            ' "C:\Src\ZenmeLor\Bin\Debug".
            If Not File.Exists(exePath) Then
                'We're probably debugging.
                For i As Integer = 1 To 3
                    Dim parentDir As DirectoryInfo = Directory.GetParent(updatesPath)
                    updatesPath = parentDir.FullName
                Next
                updatesPath = Path.Combine(updatesPath, "ZenmeLor\Bin\Debug")
                exePath = Path.Combine(updatesPath, "ZenmeLor.exe")
            End If

            If programName.Length = 0 Then
                updateList = allUpdates.GetAllUpdates()
            Else
                updateList = allUpdates.GetUpdatesByProgramName(programName)
            End If
            ' No stored updates gives Nothing, which runs as an empty list.
            If updateList Is Nothing Then updateList = New DradaNiaUpdate() {}

            ' The host process is started only when there is at least one update. Without the host
            ' executable nothing is installed, and the run ends as canceled.
            If updateList.Count > 0 Then
                If Not File.Exists(exePath) Then
                    WriteToEventLog("Installer host, " & exePath & ", not found.", "ValreTro.dll", EventLogEntryType.Error, "ValreTro")
                    _installStarted = False
                    RaiseEvent InsatallationCanceled(programName)
                    Exit Sub
                End If
                Try
                    programToStart = New Process()
                    programToStart.StartInfo.FileName = exePath
                    programToStart.StartInfo.UseShellExecute = True
                    ' The host stores its port once it listens, so the old one is cleared and the
                    ' first install waits for the new one (or for the host to end).
                    SaveSetting("DradaNiaUpdateInstaller", "Settings", "TCP Port", "")
                    programToStart.Start()
                    ' The loop ends once the host has written a port or has exited, checking every
                    ' 200 ms. It has no time limit, so a host that keeps running without writing a
                    ' port holds this loop and Install_LOCK with it. A host that exits without a
                    ' port does not stop the run.
                    Do While GetSetting("DradaNiaUpdateInstaller", "Settings", "TCP Port", "") = "" AndAlso Not programToStart.WaitForExit(200)
                    Loop
                Catch ex As Exception
                    WriteToEventLog("Error starting update installer host: " & ex.Message, "ValreTro.dll", EventLogEntryType.Error, "ValreTro")
                    Try
                        ' CloseMainWindow returns False when the host has no main window to close,
                        ' and only then is it killed. Failures here are ignored because the run is
                        ' already being canceled.
                        If Not programToStart.CloseMainWindow() Then
                            programToStart.Kill()
                        End If
                        programToStart.Close()
                    Catch
                    End Try
                    _installStarted = False
                    RaiseEvent InsatallationCanceled(programName)
                    Exit Sub
                End Try

                ' With an empty list no host is started and this event is skipped, but the loop
                ' below still runs one pass, sleeps five seconds and ends, so InstallationFinished
                ' is raised without a matching InstallationStarted.
                RaiseEvent InstallationStarted(programName)
            End If

            ' Updates canceled in an earlier run get another try. This happens only once, before
            ' the loop, so an update that ends canceled during this run is not retried in it.
            For Each u As DradaNiaUpdate In updateList
                If u.InstallState = DradaNiaUpdate.INSTALL_STATE.INSTALL_STATE_CANCELED Then
                    u.InstallState = DradaNiaUpdate.INSTALL_STATE.INSTALL_STATE_READY
                End If
            Next

            ' Each pass assumes the run is done, and any update that still needs work sets
            ' installFinished back to False. wait stays True unless an install was attempted, so a
            ' pass that installed something starts the next pass without the five-second sleep.
            Do
                installFinished = True
                Dim wait As Boolean = True

                For Each u As DradaNiaUpdate In updateList
                    ' The cancel is checked only between updates, so an install already inside
                    ' u.Install finishes before the run stops.
                    If _cancelInstall Then Exit For
                    updateProgramName = u.ProgramName
                    Select Case u.DownloadState
                        Case DradaNiaUpdate.DOWNLOAD_STATE.DL_STATE_TRANSFERRED
                            installFinished = False
                            ' A BITS job's files are not usable until the job is completed, so a
                            ' transferred download is completed here and the install happens on a
                            ' later pass. One that can't be completed ends the run, and the host is
                            ' still closed below.
                            Try
                                u.CompleteDownload()
                            Catch ex As Exception
                                WriteToEventLog(ex.Message, "ValreTro.dll", EventLogEntryType.Error, "ValreTro")
                                RaiseEvent InstallationStatusChanged(updateProgramName, u.UpdateName, u.Version, "Error")
                                ' Leaving the loop this way keeps _cancelInstall False, so the run
                                ' still clears the ready names and raises InstallationFinished
                                ' rather than a cancel event.
                                Exit Do
                            End Try
                            RaiseEvent InstallationStatusChanged(updateProgramName, u.UpdateName, u.Version, "Downloaded")
                        Case DradaNiaUpdate.DOWNLOAD_STATE.DL_STATE_ACKNOWLEDGED, DradaNiaUpdate.DOWNLOAD_STATE.DL_STATE_COMPLETED
                            Try
                                Select Case u.InstallState
                                    Case DradaNiaUpdate.INSTALL_STATE.INSTALL_STATE_READY
                                        installFinished = False
                                        wait = False
                                        RaiseEvent InstallationStatusChanged(updateProgramName, u.UpdateName, u.Version, "Installing")
                                        u.Install()
                                        ' Recorded before the state check, so the flag is set even
                                        ' if the update ends in error or canceled.
                                        If u.RestartRequired Then
                                            _restartRequired = True
                                        End If
                                        ' Only canceled, error and installed outcomes raise a
                                        ' status event. Any other state after Install raises none,
                                        ' and the next pass sees that state again.
                                        Select Case u.InstallState
                                            Case DradaNiaUpdate.INSTALL_STATE.INSTALL_STATE_CANCELED
                                                RaiseEvent InstallationStatusChanged(updateProgramName, u.UpdateName, u.Version, "Canceled")
                                            Case DradaNiaUpdate.INSTALL_STATE.INSTALL_STATE_ERROR
                                                RaiseEvent InstallationStatusChanged(updateProgramName, u.UpdateName, u.Version, "Error")
                                            Case DradaNiaUpdate.INSTALL_STATE.INSTALL_STATE_INSTALLED
                                                If u.RestartRequired Then
                                                    RaiseEvent InstallationStatusChanged(updateProgramName, u.UpdateName, u.Version, "Needs Restart")
                                                Else
                                                    RaiseEvent InstallationStatusChanged(updateProgramName, u.UpdateName, u.Version, "Installed")
                                                End If
                                        End Select
                                    Case DradaNiaUpdate.INSTALL_STATE.INSTALL_STATE_STARTED
                                        ' An install already marked started keeps the run waiting
                                        ' only if it began within the last 10 minutes. One started
                                        ' 4 minutes ago holds the loop, one started 12 minutes ago
                                        ' is left behind so the loop can end.
                                        If u.InstallStartDate > DateAdd(DateInterval.Minute, -10, Now) Then
                                            installFinished = False
                                        End If
                                End Select

                            Catch ex As Exception
                                WriteToEventLog(ex.Message, "ValreTro.dll", EventLogEntryType.Error, "ValreTro")
                            End Try
                        Case DradaNiaUpdate.DOWNLOAD_STATE.DL_STATE_ERROR
                            ' A failed download is reported again on every pass but does not keep
                            ' the run going by itself.
                            RaiseEvent InstallationStatusChanged(updateProgramName, u.UpdateName, u.Version, "Error")
                        Case Else
                            ' Downloads still queued or transferring keep the run waiting.
                            ' Debug.Print writes only in debug builds.
                            Debug.Print(u.UpdateName & vbTab & u.DownloadState.ToString)
                            installFinished = False
                    End Select
                Next

                ' Waiting only on passes where nothing was installed lets BITS progress between
                ' checks without delaying a run that is still installing.
                If wait Then Thread.Sleep(5000)

                ' The list is read again on every pass, so updates added or removed elsewhere
                ' during the run are seen. An empty store ends the run even if the last pass found
                ' pending work.
                If programName.Length = 0 Then
                    updateList = allUpdates.GetAllUpdates()
                Else
                    updateList = allUpdates.GetUpdatesByProgramName(programName)
                End If
                If updateList Is Nothing Then
                    installFinished = True
                Else
                    If updateList.Length = 0 Then
                        installFinished = True
                    End If
                End If
            Loop Until installFinished Or _cancelInstall
            ' Runs after every way out of the loop: finished, canceled or stopped by a failed
            ' download completion.
            Try
                If Not programToStart Is Nothing Then
                    If Not programToStart.CloseMainWindow() Then
                        programToStart.Kill()
                    End If
                    programToStart.Close()
                End If
            Catch ex As Exception
                WriteToEventLog("Error closing update installer host: " & ex.Message, "ValreTro.dll", EventLogEntryType.Error, "ValreTro")
            End Try
            ' A canceled run lowers download priority for the same program name it raised at the
            ' start, and clears _installStarted before raising the event so handlers see
            ' Installing as False.
            If _cancelInstall Then
                LowerAllUpdateDownloadPriorities(programName)
                _installStarted = False
                RaiseEvent InsatallationCanceled(programName)
            Else
                ' Updates_LOCK is taken inside Install_LOCK, the documented order. Only the ready
                ' list is pruned; the found list waits for the next check to be rebuilt.
                SyncLock Updates_LOCK
                    If programName.Length > 0 Then
                        If _programNamesForReadyToInstallUpdates.Contains(programName) Then
                            _programNamesForReadyToInstallUpdates.Remove(programName)
                        End If
                    Else
                        _programNamesForReadyToInstallUpdates.Clear()
                    End If
                End SyncLock
                ' Clearing the flag before the event lets a handler start another install and see
                ' Installing as False.
                If _installStarted Then
                    _installStarted = False
                    RaiseEvent InstallationFinished(programName, _restartRequired)
                End If
            End If
            allUpdates = Nothing
        End SyncLock
    End Sub

    Public ReadOnly Property RestartRequired() As Boolean
        Get
            Return _restartRequired
        End Get
    End Property

    ''' <summary>
    ''' Read without a lock; it turns True only once a run has taken Install_LOCK, not when
    ''' InstallUpdates is called.
    ''' </summary>
    Public ReadOnly Property Installing() As Boolean
        Get
            Return _installStarted
        End Get
    End Property

    ''' <summary>
    ''' A running install is only flagged here; it stops at the next update boundary and raises
    ''' InsatallationCanceled itself with its own program name. With no run started, the event is
    ''' raised at once with an empty program name.
    ''' </summary>
    Public Sub CancelInstallation()
        If _installStarted Then
            _cancelInstall = True
        Else
            RaiseEvent InsatallationCanceled("")
        End If
    End Sub

    ''' <summary>
    ''' Returns at once. Progress, errors and the end of the run arrive only through events.
    ''' </summary>
    Public Sub InstallUpdates(Optional ByVal programName As String = "")
        Dim invoker As New InstallUpdatesDelegate(AddressOf _InstallUpdates)
        invoker.BeginInvoke(programName, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Answers from the list built by the last check, not from the store. Contains uses ordinal,
    ''' case-sensitive string equality, so the name must match the configured AppName exactly. An
    ''' empty name asks whether any program has updates.
    ''' </summary>
    Public Function UpdatesExist(Optional ByVal programName As String = "") As Boolean
        SyncLock Updates_LOCK
            If programName.Length > 0 Then
                Return _programNamesForFoundUpdates.Contains(programName)
            Else
                Return _programNamesForFoundUpdates.Count > 0
            End If
        End SyncLock
    End Function

    ''' <summary>
    ''' Same rules as UpdatesExist, but against the ready list, which a finished install also
    ''' prunes.
    ''' </summary>
    Public Function UpdatesAreReadyToInstall(Optional ByVal programName As String = "") As Boolean
        SyncLock Updates_LOCK
            If programName.Length > 0 Then
                Return _programNamesForReadyToInstallUpdates.Contains(programName)
            Else
                Return _programNamesForReadyToInstallUpdates.Count > 0
            End If
        End SyncLock
    End Function

    ''' <summary>
    ''' Called at the start of an install. An empty program name is passed on unchanged to
    ''' ChangeDownloadPriority.
    ''' </summary>
    Friend Sub RaiseUpdateDownloadPriorities(ByVal programName As String)
        Dim allUpdates As DradaNiaUpdates = Me.Updates()
        allUpdates.ChangeDownloadPriority(programName, DradaNiaUpdate.DOWNLOAD_PRIORITY.DL_PRIORITY_FOREGROUND)
        allUpdates = Nothing
    End Sub

    ''' <summary>
    ''' Called only when an install is canceled, setting the downloads back to the high priority
    ''' level.
    ''' </summary>
    Friend Sub LowerAllUpdateDownloadPriorities(ByVal programName As String)
        Dim allUpdates As DradaNiaUpdates = Me.Updates()
        allUpdates.ChangeDownloadPriority(programName, DradaNiaUpdate.DOWNLOAD_PRIORITY.DL_PRIORITY_HIGH)
        allUpdates = Nothing
    End Sub

    ''' <summary>
    ''' Rebuilds both program-name lists from every stored update under Updates_LOCK. Installed and
    ''' errored updates are skipped, ready ones go into both lists, and not-ready ones go into the
    ''' found list. The count is read before the lock, so updates added later are not seen until the
    ''' next check. It also marks long-stalled installs as errors and raises UpdatesReadyToInstall,
    ''' at most once per 45 seconds and never during an install.
    ''' </summary>
    Private Sub CheckExistingUpdates()
        Dim intI As Integer
        Dim update As DradaNiaUpdate
        Dim allUpdates As DradaNiaUpdates = Me.Updates()
        Dim updatesCount As Integer = allUpdates.Count

        SyncLock Updates_LOCK
            Dim bdm As BitsManagerSvr = BitsManagerSvr.Instance()
            bdm.GetJobs(True)
            _programNamesForReadyToInstallUpdates.Clear()
            _programNamesForFoundUpdates.Clear()

            For intI = 0 To updatesCount - 1
                update = allUpdates.GetUpdate(intI)
                ' An index with no update is skipped.
                If Not update Is Nothing Then
                    Select Case update.InstallState
                        Case DradaNiaUpdate.INSTALL_STATE.INSTALL_STATE_INSTALLED, DradaNiaUpdate.INSTALL_STATE.INSTALL_STATE_ERROR
                        Case DradaNiaUpdate.INSTALL_STATE.INSTALL_STATE_READY
                            If Not _programNamesForReadyToInstallUpdates.Contains(update.ProgramName) Then
                                _programNamesForReadyToInstallUpdates.Add(update.ProgramName)
                            End If
                            If Not _programNamesForFoundUpdates.Contains(update.ProgramName) Then
                                _programNamesForFoundUpdates.Add(update.ProgramName)
                            End If
                        Case DradaNiaUpdate.INSTALL_STATE.INSTALL_STATE_NOT_READY
                            ' A transferred download is completed here, and its program counts as
                            ' ready even if completing it failed, because the add happens after
                            ' the catch.
                            If update.DownloadState = DradaNiaUpdate.DOWNLOAD_STATE.DL_STATE_TRANSFERRED Then
                                Try
                                    update.CompleteDownload()
                                Catch ex As Exception
                                    WriteToEventLog(ex.Message, "ValreTro.dll", EventLogEntryType.Error, "ValreTro")
                                End Try
                                If Not _programNamesForReadyToInstallUpdates.Contains(update.ProgramName) Then
                                    _programNamesForReadyToInstallUpdates.Add(update.ProgramName)
                                End If
                            Else
                                ' Names are added and removed as updates are met in index order,
                                ' so the last update decides. If program A has a ready update at
                                ' index 0 and a downloading one at index 1, A leaves the ready
                                ' list; in the reverse order it stays.
                                If _programNamesForReadyToInstallUpdates.Contains(update.ProgramName) Then
                                    _programNamesForReadyToInstallUpdates.Remove(update.ProgramName)
                                End If
                            End If
                            If Not _programNamesForFoundUpdates.Contains(update.ProgramName) Then
                                _programNamesForFoundUpdates.Add(update.ProgramName)
                            End If
                        Case DradaNiaUpdate.INSTALL_STATE.INSTALL_STATE_STARTED
                            ' An install marked started more than 30 minutes ago is set to error.
                            ' The install loop above stops waiting on such an install after 10
                            ' minutes.
                            If update.InstallStartDate < DateAdd(DateInterval.Minute, -30, Now) Then
                                update.InstallState = DradaNiaUpdate.INSTALL_STATE.INSTALL_STATE_ERROR
                            End If
                    End Select
                End If
            Next
            ' The names are copied to an array for the event, so handlers never touch the shared
            ' list.
            Dim updateCount As Integer = _programNamesForReadyToInstallUpdates.Count
            If updateCount > 0 Then
                Dim programNames(updateCount - 1) As String
                For intI = 0 To updateCount - 1
                    programNames(intI) = _programNamesForReadyToInstallUpdates(intI)
                Next
                ' The timestamp is updated even when an active install suppresses the event, so a
                ' suppressed event still starts a new 45-second window.
                If DateDiff(DateInterval.Second, _UpdatesReadyToInstallLastFired, Now) > 45 Then
                    _UpdatesReadyToInstallLastFired = Now
                    If Not _installStarted Then RaiseEvent UpdatesReadyToInstall(programNames)
                End If
            End If
            update = Nothing
            allUpdates = Nothing
            bdm = Nothing
        End SyncLock
    End Sub

    ''' <summary>
    ''' Gives the folder of the file this type was loaded from, as Assembly.Location reports it.
    ''' </summary>
    Protected Function CurrentAssemblyFolder() As String
        Dim location = System.Reflection.Assembly.GetAssembly(GetType(DradaNiaUpdateManager)).Location
        Dim dir As String = System.IO.Path.GetDirectoryName(location)
        Return dir
    End Function

    ''' <summary>
    ''' Reads the configured apps from the UpdateApps section of DradaNiaIniSettings. For each app
    ''' whose own ini file exists, it compares the online program version with the installed one,
    ''' then compares each of the app's catalog databases with its online version. Newer versions
    ''' get a download through CreateUpdate, and queued updates that are outdated are canceled and
    ''' deleted. Exceptions not caught here reach _CheckUpdates, which logs them and raises
    ''' ErrorCheckingUpdates.
    ''' </summary>
    Private Sub CheckForNewUpdates()
        Dim allUpdates As DradaNiaUpdates
        Dim bdm As BitsManagerSvr = BitsManagerSvr.Instance()
        bdm.GetJobs(True)
        Dim btm As SharpBits.Base.BitsManager = bdm.GetBitsManager()
        Dim updatesFolder As String
        Dim ini As New DradaNiaIniSettings()
        Dim numApps As String = ini("UpdateApps", "AppCount")

        ' A missing AppCount skips the whole check. A value that is not numeric makes CInt throw,
        ' which ends the check.
        If numApps.Length > 0 Then
            Dim max As Integer = CInt(numApps)
            allUpdates = Me.Updates()
            Dim updateInfo(1) As String
            Dim manufacturerNames(1) As String
            Dim appName As String
            Dim appIniPath As String
            Dim errorMessage As String = ""
            Dim ver, dirPath As String
            Dim catalogPath As String
            Dim mdbPath As String
            Dim folder As String
            Dim catalogUpdateName As String
            Dim appVersion As String
            Dim dbVersion, onlineVersion, remotePath As String
            Dim paths() As String
            Dim suffix As String
            Dim appTitleLike As String
            Dim processName As String
            Dim u As DradaNiaUpdate
            Dim iniSectionName As String
            Dim versionIniSection As String
            Dim versionIniKey As String
            Dim expectedUpdateName As String
            Dim queueUpdate As Boolean
            Dim updateList() As DradaNiaUpdate

            ' The application data folder must exist before any local download path is built from
            ' it.
            If Not CreateAppDataFolder() Then
                WriteToEventLog("Unable to create application data folder.", "ValreTro.dll", EventLogEntryType.Error, "ValreTro")
                RaiseEvent ErrorCheckingUpdates("Unable to create application data folder.")
                Exit Sub
            End If
            updatesFolder = AppDataFolder()

            ' The per-app keys are numbered from 1: with AppCount 2, keys such as AppName1,
            ' IniFile1, AppName2 and IniFile2 are read.
            For i As Integer = 1 To max
                appName = ini("UpdateApps", "AppName" & i.ToString)
                appIniPath = ini("UpdateApps", "IniFile" & i.ToString)
                appIniPath = ReplaceVariablesInPath(appIniPath)
                versionIniSection = ini("UpdateApps", "VersionIniSection" & i.ToString)
                versionIniKey = ini("UpdateApps", "VersionIniKey" & i.ToString)
                appTitleLike = ini("UpdateApps", "AppTitleLike" & i.ToString)
                processName = ini("UpdateApps", "ProcessName" & i.ToString)
                iniSectionName = ini("UpdateApps", "IniCatalogsSection" & i.ToString)

                ' An app whose ini file does not exist is skipped entirely, catalogs included.
                If File.Exists(appIniPath) Then
                    Dim programIni As New INIFile(appIniPath)
                    expectedUpdateName = "Program Update - " & appName
                    ver = ""
                    remotePath = ""
                    errorMessage = ""
                    queueUpdate = False

                    ' If the program lookup fails, nothing is queued or deleted for the program
                    ' and its error text is not raised, but the app's catalogs are still
                    ' processed.
                    If GetLatestOnlineProgramVersionAndUpdaterPath(appName, ver, remotePath, errorMessage) Then
                        appVersion = ReadIniFileSetting(versionIniSection, versionIniKey, appIniPath, Nothing)
                        If IsVersionNewer(ver, appVersion) Then
                            ' With no queued update under this name a download is queued.
                            ' Otherwise only queued versions older than the online one are
                            ' canceled and deleted, and each of those requests a new download even
                            ' if removing it failed. A queued update already at the online version
                            ' leaves queueUpdate False, so no second download is made.
                            If Not allUpdates.UpdateNameExists(expectedUpdateName) Then
                                queueUpdate = True
                            Else
                                updateList = allUpdates.GetUpdatesByName(expectedUpdateName)
                                If Not updateList Is Nothing Then
                                    For Each u In updateList
                                        If IsVersionNewer(ver, u.Version) Then
                                            Try
                                                u.CancelDownload()
                                                u.Delete()
                                            Catch ex As Exception
                                                WriteToEventLog("Unable to cancel update, " & expectedUpdateName & ": " & ex.Message, "ValreTro.dll", EventLogEntryType.Error, "ValreTro")
                                                RaiseEvent ErrorCheckingUpdates("Unable to cancel update, " & expectedUpdateName & ": " & ex.Message)
                                            End Try

                                            queueUpdate = True
                                        End If
                                    Next
                                End If
                            End If
                        Else
                            ' The installed program is not older than the online one, so every
                            ' queued program update for this app is removed, whatever its version.
                            If allUpdates.UpdateNameExists(expectedUpdateName) Then
                                updateList = allUpdates.GetUpdatesByName(expectedUpdateName)
                                If Not updateList Is Nothing Then
                                    For Each u In updateList
                                        Try
                                            u.CancelDownload()
                                            u.Delete()
                                        Catch ex As Exception
                                            WriteToEventLog("Unable to cancel update, " & expectedUpdateName & ": " & ex.Message, "ValreTro.dll", EventLogEntryType.Error, "ValreTro")
                                            RaiseEvent ErrorCheckingUpdates("Unable to cancel update, " & expectedUpdateName & ": " & ex.Message)
                                        End Try

                                    Next
                                End If
                            End If
                        End If
                    End If
                    If queueUpdate Then
                        folder = updatesFolder & "\" & appName
                        If VerifyFolder(folder) Then
                            ' The local file keeps the last segment of the remote path after its
                            ' last "/", so "a/b/setup.exe" becomes "setup.exe". With no "/",
                            ' InStrRev gives 0 and Mid keeps the whole path.
                            folder &= "\" & Mid(remotePath, InStrRev(remotePath, "/") + 1)
                            ' An old file at the target path is deleted first. If that fails, no
                            ' job is created and the error is reported instead.
                            If File.Exists(folder) Then
                                Try
                                    File.Delete(folder)
                                    CreateUpdate(expectedUpdateName, appName, ver, folder, remotePath, appTitleLike, processName, btm)
                                Catch ex As Exception
                                    WriteToEventLog("Unable to overwrite previously downloaded update, " & folder & ": " & ex.Message, "ValreTro.dll", EventLogEntryType.Error, "ValreTro")
                                    RaiseEvent ErrorCheckingUpdates("Unable to overwrite previously downloaded update, " & folder & ": " & ex.Message)
                                End Try
                            Else
                                CreateUpdate(expectedUpdateName, appName, ver, folder, remotePath, appTitleLike, processName, btm)
                            End If
                        Else
                            WriteToEventLog("Unable to create local folder for downloading " & appName & " update.", "ValreTro.dll", EventLogEntryType.Error, "ValreTro")
                            RaiseEvent ErrorCheckingUpdates("Unable to create local folder for downloading " & appName & " update.")
                        End If
                    End If
                    ' The catalog folders sit under CatalogPath from the Program section of the
                    ' app's own ini file.
                    catalogPath = ReadIniFileSetting("Program", "CatalogPath", appIniPath, Nothing)
                    Dim suffixNmbr As Integer
                    Dim catalogs As ArrayList = GetCatalogList(iniSectionName, programIni)
                    For Each catalog As String In catalogs
                        ' Only the first comma-separated field is used. A value "ABC,x" gives the
                        ' update name "Catalog Update - ABC" and the folder CatalogPath\ABC.
                        updateInfo = Split(catalog, ",")
                        suffix = updateInfo(0)
                        catalogUpdateName = "Catalog Update - " & suffix
                        dirPath = Path.Combine(catalogPath, suffix)

                        If Directory.Exists(dirPath) Then
                            ' The For Each below takes this array once, so the later reassignment
                            ' of paths to download URLs does not change which database files are
                            ' visited.
                            paths = Directory.GetFiles(dirPath, "*.mdp")
                            For Each fileName As String In paths
                                queueUpdate = False
                                ' GetFiles already returns paths that include dirPath, and when
                                ' that path is rooted Path.Combine returns fileName unchanged.
                                folder = Path.Combine(dirPath, fileName)
                                ' Only the first row of ManufInfo is read. A database with no rows
                                ' makes Rows(0) throw, which ends the whole check.
                                Dim adapt As System.Data.OleDb.OleDbDataAdapter = New System.Data.OleDb.OleDbDataAdapter("SELECT Manuf_ShortName, FTPCat_LogonName, FTPCat_Version, FTPCat_DircFile FROM ManufInfo", "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & folder & ";Persist Security Info=True")
                                Dim table As DataTable = New DataTable()
                                adapt.Fill(table)
                                ' Index 0 holds the logon name and index 1 the short name. The
                                ' short name also names the local download folder below.
                                manufacturerNames(0) = table.Rows(0).Item("FTPCat_LogonName") & ""
                                manufacturerNames(1) = table.Rows(0).Item("Manuf_ShortName") & ""
                                dbVersion = table.Rows(0).Item("FTPCat_Version") & ""
                                mdbPath = table.Rows(0).Item("FTPCat_DircFile") & ""

                                ' Only the file name is kept, cut after the last "/" if there is
                                ' one, otherwise after the last "\". "dir/sub/cat.mdb" becomes
                                ' "cat.mdb".
                                If InStr(mdbPath, "/") > 0 Then
                                    mdbPath = Mid(mdbPath, InStrRev(mdbPath, "/") + 1)
                                ElseIf InStr(mdbPath, "\") > 0 Then
                                    mdbPath = Mid(mdbPath, InStrRev(mdbPath, "\") + 1)
                                End If
                                onlineVersion = ""
                                ' paths starts as one empty entry before the lookup and is
                                ' afterwards read as the list of download URLs.
                                paths = New String(0) {""}
                                errorMessage = ""
                                If GetLatestOnlineCatalogVersionAndUpdaterPath(manufacturerNames, mdbPath, onlineVersion, paths, errorMessage) Then
                                    If IsVersionNewer(onlineVersion, dbVersion) Then
                                        ' And binds tighter than OrElse, so this reads as an empty
                                        ' store OrElse (neither the plain name nor the "(1)" name
                                        ' exists).
                                        If allUpdates.Count = 0 OrElse (Not allUpdates.UpdateNameExists(catalogUpdateName)) And (Not allUpdates.UpdateNameExists(catalogUpdateName & "(1)")) Then
                                            queueUpdate = True
                                        Else
                                            ' Outdated copies under the plain name are removed
                                            ' first, then numbered names from "(1)" upward. The
                                            ' scan ends at the first number for which
                                            ' GetUpdatesByName gives Nothing, so numbered names
                                            ' must run without gaps.
                                            updateList = allUpdates.GetUpdatesByName(catalogUpdateName)
                                            If Not updateList Is Nothing Then
                                                For Each u In updateList
                                                    If IsVersionNewer(onlineVersion, u.Version) Then
                                                        Try
                                                            u.CancelDownload()
                                                            u.Delete()
                                                        Catch ex As Exception
                                                            WriteToEventLog("Unable to cancel update, " & expectedUpdateName & ": " & ex.Message, "ValreTro.dll", EventLogEntryType.Error, "ValreTro")
                                                            RaiseEvent ErrorCheckingUpdates("Unable to cancel update, " & expectedUpdateName & ": " & ex.Message)
                                                        End Try
                                                        queueUpdate = True
                                                    End If
                                                Next
                                            End If
                                            suffixNmbr = 1
                                            Do While True
                                                updateList = allUpdates.GetUpdatesByName(catalogUpdateName & "(" & suffixNmbr.ToString() & ")")
                                                If updateList Is Nothing Then Exit Do
                                                For Each u In updateList
                                                    If IsVersionNewer(onlineVersion, u.Version) Then
                                                        Try
                                                            u.CancelDownload()
                                                            u.Delete()
                                                        Catch ex As Exception
                                                            WriteToEventLog("Unable to cancel update, " & expectedUpdateName & ": " & ex.Message, "ValreTro.dll", EventLogEntryType.Error, "ValreTro")
                                                            RaiseEvent ErrorCheckingUpdates("Unable to cancel update, " & expectedUpdateName & ": " & ex.Message)
                                                        End Try
                                                        queueUpdate = True
                                                    End If
                                                Next
                                                suffixNmbr += 1
                                            Loop
                                        End If
                                        If queueUpdate Then
                                            Dim updateNamePostfix As String
                                            ' A catalog split into several files gets numbered
                                            ' update names. The postfix starts at "0" and is
                                            ' incremented before first use, so three URLs produce
                                            ' "(1)", "(2)" and "(3)", as the scan above expects. A
                                            ' single URL gets no suffix.
                                            If paths.Count > 1 Then
                                                updateNamePostfix = "0"
                                            Else
                                                updateNamePostfix = ""
                                            End If
                                            ' Each URL gets its own file in the manufacturer's
                                            ' folder and its own update name. The app's name is
                                            ' used as program name, so catalog updates install and
                                            ' report with their app.
                                            For Each url As String In paths
                                                folder = updatesFolder & "\" & manufacturerNames(1)
                                                If VerifyFolder(folder) Then
                                                    If updateNamePostfix.Length > 0 Then
                                                        updateNamePostfix = CStr(CInt(updateNamePostfix) + 1)
                                                    End If

                                                    folder = updatesFolder & "\" & manufacturerNames(1) & "\" & Mid(url, InStrRev(url, "/") + 1)
                                                    If File.Exists(folder) Then
                                                        Try
                                                            File.Delete(folder)
                                                            CreateUpdate(catalogUpdateName & IIf(updateNamePostfix.Length > 0, "(" & updateNamePostfix & ")", ""), appName, onlineVersion, folder, url, appTitleLike, processName, btm)
                                                        Catch ex As Exception
                                                            WriteToEventLog("Unable to overwrite previously downloaded update, " & folder & ": " & ex.Message, "ValreTro.dll", EventLogEntryType.Error, "ValreTro")
                                                            RaiseEvent ErrorCheckingUpdates("Unable to overwrite previously downloaded update, " & folder & ": " & ex.Message)
                                                        End Try
                                                    Else
                                                        CreateUpdate(catalogUpdateName & IIf(updateNamePostfix.Length > 0, "(" & updateNamePostfix & ")", ""), appName, onlineVersion, folder, url, appTitleLike, processName, btm)
                                                    End If
                                                Else
                                                    WriteToEventLog("Unable to create local folder for downloading manufacturer update.", "ValreTro.dll", EventLogEntryType.Error, "ValreTro")
                                                    RaiseEvent ErrorCheckingUpdates("Unable to create local folder for downloading manufacturer update.")
                                                End If
                                            Next
                                        End If
                                    End If
                                Else
                                    ' When the lookup fails, errorMessage holds the message
                                    ' passed on as the error text.
                                    If errorMessage.Length > 0 Then
                                        RaiseEvent ErrorCheckingUpdates(errorMessage)
                                    End If
                                End If
                            Next
                        End If
                    Next
                End If
            Next
            allUpdates = Nothing
        End If
        ini = Nothing
        btm = Nothing
        bdm = Nothing
    End Sub

    ''' <summary>
    ''' Creates a BITS download job named after the update at high priority, for one remote file to
    ''' one local path, and stores a not-ready DradaNiaUpdate that holds the job with no install
    ''' start date. BITS jobs are created suspended, so nothing transfers until Resume, which comes
    ''' after Save, so a failed Save leaves no transfer running. On any failure it logs, cancels the
    ''' job while ignoring errors from Cancel, and returns False.
    ''' </summary>
    Private Function CreateUpdate(ByVal updateName As String, ByVal programName As String, ByVal version As String, ByVal localFilePath As String, ByVal remoteFilePath As String, ByVal updateAppTitleLike As String, ByVal processName As String, ByVal bm As BitsManager) As Boolean
        Dim bj As BitsJob = Nothing

        Try
            bj = bm.CreateJob(updateName, JobType.Download)
            bj.Priority = JobPriority.High
            bj.AddFile(remoteFilePath, localFilePath)
            Dim u As New DradaNiaUpdate(updateName, programName, DradaNiaUpdate.INSTALL_STATE.INSTALL_STATE_NOT_READY, version, updateAppTitleLike, processName, localFilePath, remoteFilePath, bj, Date.MinValue)
            u.Save()
            bj.Resume()
            u = Nothing
            Return True
        Catch ex As Exception
            WriteToEventLog("Error creating update download job: " & ex.Message, "ValreTro.dll", EventLogEntryType.Error, "ValreTro")
            If Not bj Is Nothing Then
                Try
                    bj.Cancel()
                Catch
                End Try
            End If
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns the values, not the key names, of the given section in the app's ini file, with
    ''' "Catalogs" used when the name is empty. A missing section gives an empty list, so the app
    ''' simply has no catalogs to check.
    ''' </summary>
    Private Function GetCatalogList(ByVal catalogsSectionName As String, ByVal ini As INIFile) As ArrayList
        Dim retVal As New ArrayList
        If catalogsSectionName.Length = 0 Then
            catalogsSectionName = "Catalogs"
        End If
        Dim catalogsSection As Section = ini.FindSection(catalogsSectionName)
        Dim keys As List(Of Key)
        If Not catalogsSection Is Nothing Then
            keys = catalogsSection.Keys
            For Each k As Key In keys
                retVal.Add(k.Value)
            Next
        End If
        Return retVal
    End Function


End Class
