' Starts the tray updater. Main reads the command-line switches, adds or removes the
' startup-folder shortcut, and stores the autoinstall and autocheck choices in the registry. It
' then either exits, when help was shown or an earlier copy is already running, or runs an
' AppContent message loop. The public fields hold the tray icon, menu items, update manager and
' pending-install list that the rest of the program shares. The private main form is created by
' InitMainForm or ShowMainForm, and each other form helper does nothing until one of those has
' run.
Imports System.IO
Imports ValreTro

Module mainModule

    Private _mainForm As MainForm
    Public Tray As NotifyIcon
    Public UpdateManager As DradaNiaUpdateManager
    Public MainMenu As ContextMenuStrip
    Public mnuDisplayForm As ToolStripMenuItem
    Public mnuRestart As ToolStripMenuItem
    Public mnuSep1 As ToolStripSeparator
    Public mnuExit As ToolStripMenuItem
    ''' <summary>
    ''' Pending updates. Main and InstallUpdates reset it to an empty array rather than Nothing, so
    ''' code that reads its length needs no null check.
    ''' </summary>
    Public readyToInstall() As String
    ''' <summary>
    ''' installing is True only while InstallUpdates is inside UpdateManager.InstallUpdates.
    ''' exitRequested is set by ExitApplication when an exit arrives during an install.
    ''' </summary>
    Public installing, restartRequired, exitRequested As Boolean

    ''' <summary>
    ''' Windows Forms needs a single-threaded apartment, and the shell COM object used by
    ''' CreateStartupFolderShortcut is also created on this thread.
    ''' </summary>
    <STAThread()>
    Public Sub Main(ByVal args() As String)
        Dim deleteShortcut As Boolean = False
        ' 1 and 2 come from =true and =false. A later switch overwrites an earlier one, so
        ' "/autoinstall=true /autoinstall=false" ends as 2.
        Dim autoinstall As Integer = 0 'paramater not passed; ask user as default
        Dim autocheck As Integer = 0 'paramater not passed; ask user as default
        Dim help As Boolean = False
        Try
            If args IsNot Nothing AndAlso args.Count > 0 Then
                For Each param In args
                    ' /? is only trimmed, while the other switches are also lowercased, so
                    ' "/NoAutoStart" matches. Unknown switches are ignored silently.
                    If param.Trim = "/?" Then
                        help = True
                        ' The help box blocks until it is dismissed. The switches after it are
                        ' still read, and the shortcut and registry changes are still applied
                        ' before Main exits.
                        Windows.Forms.MessageBox.Show("Command-line syntax:" & vbCr & vbCr _
                        & "PrivaRex [/noautostart] [/autoinstall={true|false}] [/autocheck={true|false}] [/?]" & vbCr & vbCr _
                        & "/noautostart      " & vbTab & "(optional) Startup shortcut will be removed. " & vbCr _
                        & vbTab & vbTab & "If omitted, the startup shortcut will be restored." & vbCr & vbCr _
                        & "/autoinstall=true " & vbTab & "(optional) Updates get automatically installed" & vbCr _
                        & vbTab & vbTab & "when download is complete and programs to be" & vbCr _
                        & vbTab & vbTab & "updated are not running." & vbCr & vbCr _
                        & "/autoinstall=false" & vbTab & "(optional/default) A balloon tip lets the user know " & vbCr _
                        & vbTab & vbTab & "when updates are ready to be installed." & vbCr & vbCr _
                        & "/autocheck=true   " & vbTab & "(optional/default) A search for available updates" & vbCr _
                        & vbTab & vbTab & "occurs at the time interval specified by the " & vbCr _
                        & vbTab & vbTab & "UpdateCheckingMinutesInterval setting in" & vbCr _
                        & vbTab & vbTab & "PrivaRex.exe.config." & vbCr & vbCr _
                        & "/autocheck=false  " & vbTab & "(optional) No search for available updates occurs" & vbCr _
                        & vbTab & vbTab & "at timed intervals. The search will still" & vbCr _
                        & vbTab & vbTab & "be available through the updater's API." & vbCr & vbCr _
                        & "/?                " & vbTab & "(optional) Show syntax help screen.", "PrivaRex Help", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    ElseIf param.Trim.ToLower = "/noautostart" Then
                        deleteShortcut = True
                    ElseIf param.Trim.ToLower = "/autoinstall=true" Then
                        autoinstall = 1
                    ElseIf param.Trim.ToLower = "/autoinstall=false" Then
                        autoinstall = 2
                    ElseIf param.Trim.ToLower = "/autocheck=true" Then
                        autocheck = 1
                    ElseIf param.Trim.ToLower = "/autocheck=false" Then
                        autocheck = 2
                    End If
                Next
            End If
            ' The shortcut is restored on every start without /noautostart, so a removal lasts
            ' only while each launch passes the switch.
            If deleteShortcut Then
                DeleteStartupFolderShortcut()
            Else
                CreateStartupFolderShortcut()
            End If
            ' The value 0 has no Case, so a stored setting stays as it was. SaveSetting writes
            ' under the current user's VB program settings registry key.
            Select Case autoinstall
                Case 1
                    SaveSetting("DradaNiaUpdateManager", "Settings", "Autoinstall", "True") 'store setting in registry
                Case 2
                    SaveSetting("DradaNiaUpdateManager", "Settings", "Autoinstall", "False") 'store setting in registry
            End Select
            Select Case autocheck
                Case 1
                    SaveSetting("DradaNiaUpdateManager", "Settings", "Autocheck", "True") 'store setting in registry
                Case 2
                    SaveSetting("DradaNiaUpdateManager", "Settings", "Autocheck", "False") 'store setting in registry
            End Select
            ' Help is checked before the running-instance test. Application.Exit with no message
            ' loop running just returns, and Main ends.
            If help Then
                Application.Exit()
            ElseIf AlreadyRunning() Then
                Application.Exit()
            Else
                ReDim readyToInstall(-1)
                Application.EnableVisualStyles()
                ' Application.Run blocks here until the loop is ended, for example by
                ' Application.Exit from ExitApplication.
                Dim ctx As AppContent = New AppContent()
                Application.Run(ctx)
                ' A client that asked for the exit (ExitApplication) gets its answer first. Then the process
                ' ends here, as .NET ends it though thread pool threads are still at work (a check that waited
                ' behind an install): under Mono both the end of Main and Environment.Exit wait for them, and
                ' such a check may never end.
                Threading.Thread.Sleep(1000)
                Process.GetCurrentProcess().Kill()
            End If
        Catch ex As Exception
            ' An exception from the startup steps, such as reading another process's start time in
            ' AlreadyRunning, is logged here, and Main returns without starting the app.
            WriteToEventLog("Error in Main startup procedure: " & ex.Message, "PrivaRex.exe", EventLogEntryType.Error, "ValreTro")
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when another process with the same name started earlier than this one. The
    ''' current process is also in the list but never counts, since its start time is not less than
    ''' itself. For copies started at t=1 and t=2, the second exits and the first keeps running.
    ''' </summary>
    Private Function AlreadyRunning() As Boolean
        Dim currProcess As Process = Process.GetCurrentProcess
        Dim processName As String = currProcess.ProcessName
        Dim procs() As Process = Process.GetProcessesByName(processName)
        If procs.Length = 1 Then
            Return False
        Else
            For n As Integer = 0 To procs.Length - 1
                If procs(n).StartTime < currProcess.StartTime Then
                    Return True ' Found
                End If
            Next
            Return False
        End If
    End Function

    ''' <summary>
    ''' Hides the form, then starts shutdown with -r. Failures are swallowed; if Process.Start
    ''' throws, the menu item stays visible because the last line is skipped.
    ''' </summary>
    Public Sub RestartComputer()
        Try
            CloseMainForm()
            Process.Start("shutdown", "-r")
            mnuRestart.Visible = False
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Removes the shortcut from both the per-user and the all-users startup folders, while
    ''' CreateStartupFolderShortcut writes only the per-user one. If the first delete throws, the
    ''' second folder is not tried and the error is logged.
    ''' </summary>
    Public Sub DeleteStartupFolderShortcut()
        Try
            Dim startupFolderPath As String
            Dim shortcutPath As String
            startupFolderPath = Environment.GetFolderPath(Environment.SpecialFolder.Startup)
            shortcutPath = Path.Combine(startupFolderPath, "CyveBex Updater.lnk")
            If File.Exists(shortcutPath) Then File.Delete(shortcutPath)

            startupFolderPath = Environment.GetFolderPath(Environment.SpecialFolder.CommonStartup)
            shortcutPath = Path.Combine(startupFolderPath, "CyveBex Updater.lnk")
            If File.Exists(shortcutPath) Then File.Delete(shortcutPath)
        Catch ex As Exception
            WriteToEventLog("Error in DeleteStartupFolderShortcut procedure: " & ex.Message, "PrivaRex.exe", EventLogEntryType.Error, "ValreTro")
        End Try
    End Sub

    ''' <summary>
    ''' Writes a shortcut only when none exists, so an existing one is kept even if it points
    ''' elsewhere. The target is the current exe with no arguments, so launches from it use the
    ''' stored registry settings.
    ''' </summary>
    Public Sub CreateStartupFolderShortcut()
        Try
            Dim wshShell As New IWshRuntimeLibrary.WshShellClass
            Dim objShortcut As IWshRuntimeLibrary.IWshShortcut
            Dim startupFolderPath As String = Environment.GetFolderPath(Environment.SpecialFolder.Startup)
            Dim shortcutPath As String = Path.Combine(startupFolderPath, "CyveBex Updater.lnk")

            If Not File.Exists(shortcutPath) Then 'if no shortcut exists
                objShortcut = CType(wshShell.CreateShortcut(shortcutPath), IWshRuntimeLibrary.IWshShortcut)
                objShortcut.TargetPath = Application.ExecutablePath
                objShortcut.WorkingDirectory = Application.StartupPath
                objShortcut.Description = "CyveBex Updater"
                objShortcut.Save() 'create the shortcut
            End If
        Catch ex As Exception
            WriteToEventLog("Error in CreateStartupFolderShortcut procedure: " & ex.Message, "PrivaRex.exe", EventLogEntryType.Error, "ValreTro")
        End Try
    End Sub

    ''' <summary>
    ''' Always replaces _mainForm. CheckInstallState then runs on a form that has a handle but has
    ''' not been shown.
    ''' </summary>
    Public Sub InitMainForm()
        _mainForm = New MainForm
        Dim handle As IntPtr = _mainForm.Handle 'mainForm constructor (above line) does not load the form, but handle property does; this statement "initializes" the form for accessibility later in this procedure.
        _mainForm.CheckInstallState()
    End Sub

    ''' <summary>
    ''' newForm forces a fresh form even when one exists. An empty statusMessage leaves the label's
    ''' current text.
    ''' </summary>
    Public Sub ShowMainForm(Optional ByVal statusMessage As String = "", Optional ByVal newForm As Boolean = False)
        Dim newFormHandle As IntPtr
        If newForm Or _mainForm Is Nothing Then
            _mainForm = New MainForm
            newFormHandle = _mainForm.Handle 'mainForm constructor (above line) does not load the form, but handle property does; this statement "initializes" the form for accessibility later in this procedure. Otherwise, a new form won't show again after close.
        End If
        If statusMessage.Length > 0 Then
            _mainForm.statusLabel.Text = statusMessage
        End If
        _mainForm.SafeShow()
    End Sub

    Public Sub MoveMainFormOutOfTheWay()
        If _mainForm IsNot Nothing Then
            _mainForm.SafeMoveToUpperRight()
        End If
    End Sub

    ''' <summary>
    ''' The flag brackets the call, and the pending list is emptied once the call returns.
    ''' </summary>
    Public Sub InstallUpdates()
        installing = True
        UpdateManager.InstallUpdates("")
        ReDim readyToInstall(-1)
        installing = False
    End Sub

    Public Sub CloseMainForm()
        If _mainForm IsNot Nothing Then
            _mainForm.SafeHide()
        End If
    End Sub

    ''' <summary>
    ''' This helper and the ones around it do nothing until InitMainForm or ShowMainForm has created
    ''' the form.
    ''' </summary>
    Public Sub ShowUpdateStatusInMainForm(ByVal programName As String, ByVal updateName As String, ByVal version As String, ByVal status As String)
        If _mainForm IsNot Nothing Then
            _mainForm.ShowUpdateStatus(programName, updateName, version, status)
        End If
    End Sub

    Public Sub CheckInstallStateOnMainForm()
        If _mainForm IsNot Nothing Then
            _mainForm.CheckInstallState()
        End If
    End Sub

    Public Sub DisableInstallButtonOnMainForm()
        If _mainForm IsNot Nothing Then
            _mainForm.DisableInstallButton()
        End If
    End Sub

    Public Sub EnableInstallButtonOnMainForm()
        If _mainForm IsNot Nothing Then
            _mainForm.EnableInstallButton()
        End If
    End Sub

    ''' <summary>
    ''' During an install, Application.Exit is not called here: exitRequested records the request
    ''' and the install is cancelled. Any exception, such as UpdateManager being Nothing, is
    ''' swallowed, and the app keeps running.
    ''' </summary>
    Public Sub ExitApplication()
        Try
            If UpdateManager.Installing Then
                exitRequested = True
                UpdateManager.CancelInstallation()
            Else
                Application.Exit()
            End If
        Catch
        End Try
    End Sub

    Public Function WriteToEventLog(ByVal entry As String, _
      Optional ByVal appName As String = _
      "PrivaRex.exe", Optional _
      ByVal eventType As EventLogEntryType = _
      EventLogEntryType.Information, _
      Optional ByVal logName As String = _
      "ValreTro") As Boolean

        ' ----------------------------------------------------------
        ' PURPOSE: Write a new entry to the Event Log

        ' ACCEPTS: entry     - Value to write
        '          appName   - Name of Application (use the name of
        '                      your project)
        '          eventType - Entry type (use system EventLogEntryType 
        '                      enumerated values)
        '          logName   - Name of Log (System, Application; 
        '                      Security is read-only) 

        ' RETURNS: True - Success, False - Failure
        ' ----------------------------------------------------------

        Dim objEventLog As New EventLog()

        ' Any failure, including being unable to check or register the source, returns False
        ' instead of throwing, so the Catch blocks that call this cannot raise a second error.
        Try
            ' Register the App as an Event Source
            If Not EventLog.SourceExists(appName) Then
                EventLog.CreateEventSource(appName, logName)
            End If

            objEventLog.Source = appName

            ' WriteEntry is overloaded; this is one
            ' of 10 ways to call it
            objEventLog.WriteEntry(entry, eventType)

            Return True

        Catch Ex As Exception
            Return False
        Finally
            objEventLog.Dispose()
        End Try
    End Function

End Module
