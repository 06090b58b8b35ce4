Imports System.IO
Imports System.Threading
Imports PrivaRex
Imports ValreTro
Imports Xunit

''' <summary>
''' Each test run of Main must end at the help box, so every switch list closes with /?.
''' </summary>
Public Class SwitchesTests

    ''' <summary>Runs Main on a window thread of its own, closing the syntax box that /? shows.</summary>
    Private Shared Function RunMainWithHelp(ByVal ParamArray args() As String) As Boolean
        Dim boxShown As Boolean
        ' WinForms windows need a single-threaded apartment thread, hence the separate thread with
        ' STA set before Start.
        Dim main As New Thread(Sub() mainModule.Main(args))
        main.SetApartmentState(ApartmentState.STA)
        main.Start()
        ' The box is found by its title among the open forms, so it must already be showing before
        ' it can be closed.
        WaitUntil(Function() Application.OpenForms.Cast(Of Form)().Any(Function(f) f.Text = "PrivaRex Help"))
        Dim box As Form = Application.OpenForms.Cast(Of Form)().First(Function(f) f.Text = "PrivaRex Help")
        boxShown = True
        ' A form may only be touched from the thread that created it, so Close is marshalled there
        ' with Invoke.
        box.Invoke(New MethodInvoker(AddressOf box.Close))
        ' Main must return within 30 seconds once the box is closed, or the test fails.
        Assert.True(main.Join(30000))
        Return boxShown
    End Function

    <Fact>
    Public Sub SwitchesSetTheShortcutAndTheStoredSettings()
        Prepare()
        ' The test expects the Startup shortcut to be written inside ConfigFolder.
        Environment.CurrentDirectory = ConfigFolder
        Dim shortcut As String = Path.Combine(ConfigFolder, "CyveBex Updater.lnk")

        ' A bare /? still leaves the shortcut in place, written as text with a TargetPath= line.
        Assert.True(RunMainWithHelp("/?"))
        Assert.Contains("TargetPath=", File.ReadAllText(shortcut))

        ' The mixed-case switches check that matching ignores case. The unknown switch doesn't
        ' stop the run, /noautostart removes the shortcut, and the values are stored as "True" and
        ' "False".
        Assert.True(RunMainWithHelp("/noautostart", "/AutoInstall=true", "/autocheck=false", "/unknown", "/?"))
        Assert.False(File.Exists(shortcut))
        Assert.Equal("True", GetSetting("DradaNiaUpdateManager", "Settings", "Autoinstall"))
        Assert.Equal("False", GetSetting("DradaNiaUpdateManager", "Settings", "Autocheck"))

        ' The opposite values overwrite the previous ones, showing that each run stores what it is
        ' given.
        Assert.True(RunMainWithHelp("/noautostart", "/autoinstall=false", "/autocheck=true", "/?"))
        Assert.Equal("False", GetSetting("DradaNiaUpdateManager", "Settings", "Autoinstall"))
        Assert.Equal("True", GetSetting("DradaNiaUpdateManager", "Settings", "Autocheck"))
    End Sub

End Class

Public Class PrivaRexTests

    <Fact>
    Public Sub TrayMenuOpensTheWindowListingTheUpdates()
        ' A ready WindowApp update is added so that the window has a row to list.
        StartPrivaRex()
        AddReadyUpdate("WindowApp", "none")
        Try
            Assert.Equal("CyveBex Updater", Tray.Text)
            Assert.True(Tray.Visible)
            Assert.NotNull(Tray.Icon)
            ' The tray menu must hold exactly these four items, in this order.
            Assert.Equal(New ToolStripItem() {mnuDisplayForm, mnuRestart, mnuSep1, mnuExit}, MainMenu.Items.Cast(Of ToolStripItem)().ToArray())
            Assert.False(mnuRestart.Available)

            ' OnUi runs the click on the window thread, where the menu and form live.
            OnUi(Sub() mnuDisplayForm.PerformClick())
            ' Single fails if the click opened no window or more than one.
            Dim window As MainForm = Application.OpenForms.OfType(Of MainForm)().Single()
            Dim rows As New List(Of String)
            OnUi(Sub()
                     Assert.True(window.Visible)
                     For Each item As ListViewItem In window.ListView1.Items
                         rows.Add(String.Join("|", item.SubItems.Cast(Of ListViewItem.ListViewSubItem)().Select(Function(s) s.Text)))
                     Next
                     ' Hiding the window leaves exactly one MainForm for the other tests to find.
                     window.hideButton.PerformClick()
                 End Sub)
            ' A row's subitems are joined as program|update name|version|status.
            Assert.Contains("WindowApp|Program Update - WindowApp|2.0|Downloaded", rows)
        Finally
            ' Finally removes the update even if an assertion fails.
            DeleteUpdates("WindowApp")
        End Try
    End Sub

    ''' <summary>
    ''' A check finds DemoApp's newer version on the catalog service, downloads it, reports it ready
    ''' and, with Autoinstall True and DemoApp not running, installs it through ZenmeLor.
    ''' </summary>
    <Fact>
    Public Sub CheckDownloadsTheNewerVersionAndAutoinstallInstallsIt()
        StartPrivaRex()
        ' Deleting the installed record keeps an earlier run from hiding DemoApp's update.
        File.Delete(InstalledIniFile)
        Dim programIni As String = Path.Combine(ConfigFolder, "DemoApp", "DemoApp.ini")
        Directory.CreateDirectory(Path.GetDirectoryName(programIni))
        ' Version 1.0 in DemoApp's ini is older than the 2.0 that the catalog service reports, so
        ' the check finds an update.
        File.WriteAllText(programIni, "[Program]" & vbLf & "Version=1.0" & vbLf)
        SaveSetting("DradaNiaUpdateManager", "Settings", "Autoinstall", "True")
        ' AutoResetEvent: each pass waits for a check of its own. The ManualResetEvents stay set
        ' once their event has fired.
        Dim checked As New AutoResetEvent(False)
        Dim ready As New ManualResetEvent(False)
        Dim installed As New ManualResetEvent(False)
        ' The delegates are kept in variables so that Finally can remove exactly the ones added.
        Dim checkedHandler As New DradaNiaUpdateManager.FinishedCheckingUpdatesEventHandler(Sub() checked.Set())
        Dim readyHandler As New DradaNiaUpdateManager.UpdatesReadyToInstallEventHandler(Sub(programNames) ready.Set())
        Dim installedHandler As New DradaNiaUpdateManager.InstallationFinishedEventHandler(Sub(programName, restart) installed.Set())
        AddHandler UpdateManager.FinishedCheckingUpdates, checkedHandler
        AddHandler UpdateManager.UpdatesReadyToInstall, readyHandler
        AddHandler UpdateManager.InstallationFinished, installedHandler
        Try
            ' The first check queues the download; a later one finds it transferred.
            For i As Integer = 1 To 3
                ' There are up to three checks, one second apart, stopping as soon as the ready
                ' event has fired.
                UpdateManager.CheckUpdates(True)
                Assert.True(checked.WaitOne(60000))
                If ready.WaitOne(0) Then Exit For
                Thread.Sleep(1000)
            Next
            Assert.True(installed.WaitOne(60000))
            ' Install's second overload writes the new version into the ini after setup exits with
            ' 0.
            Assert.Equal("2.0", INIFile.GetValue("Program", "Version", programIni))
            ' The setup records its run in a .log file beside itself, which proves it ran from
            ' DemoApp's download folder.
            Assert.True(File.Exists(Path.Combine(ConfigFolder, "CyveBex", "DradaNiaUpdt", "DemoApp", "DemoAppSetup.exe.log")))
            Assert.Contains(UpdateManager.GetUpdateStatuses(), Function(s) s.ProgramName = "DemoApp" AndAlso s.Version = "2.0" AndAlso s.Status = "Installed")
        Finally
            RemoveHandler UpdateManager.FinishedCheckingUpdates, checkedHandler
            RemoveHandler UpdateManager.UpdatesReadyToInstall, readyHandler
            RemoveHandler UpdateManager.InstallationFinished, installedHandler
            ' Autoinstall is reset to False so that later tests don't install automatically.
            SaveSetting("DradaNiaUpdateManager", "Settings", "Autoinstall", "False")
            DeleteUpdates("DemoApp")
        End Try
    End Sub

    <Fact>
    Public Sub CancelStopsTheInstallBetweenUpdates()
        StartPrivaRex()
        ' Two updates are queued so that a cancel during the first still leaves an update
        ' unstarted.
        AddReadyUpdate("SlowApp", SetupScript(0, 2))
        AddReadyUpdate("SlowApp", SetupScript(0, 2))
        Dim canceled As New ManualResetEvent(False)
        ' Cancelling from InstallationStarted asks for the stop as soon as the first install
        ' begins.
        Dim startedHandler As New DradaNiaUpdateManager.InstallationStartedEventHandler(Sub(programName) UpdateManager.CancelInstallation())
        Dim canceledHandler As New DradaNiaUpdateManager.InsatallationCanceledEventHandler(Sub(programName) canceled.Set())
        AddHandler UpdateManager.InstallationStarted, startedHandler
        AddHandler UpdateManager.InsatallationCanceled, canceledHandler
        Try
            UpdateManager.InstallUpdates("SlowApp")
            Assert.True(canceled.WaitOne(60000))
            ' Once the canceled event has fired, the manager must no longer report an install in
            ' progress.
            Assert.False(UpdateManager.Installing)
            Assert.DoesNotContain(UpdateManager.GetUpdateStatuses(), Function(s) s.ProgramName = "SlowApp" AndAlso s.Status = "Installed")
        Finally
            RemoveHandler UpdateManager.InstallationStarted, startedHandler
            RemoveHandler UpdateManager.InsatallationCanceled, canceledHandler
            DeleteUpdates("SlowApp")
        End Try
    End Sub

    ''' <summary>
    ''' PrivaRex.exe run as its users run it, from a copy that asks the catalog service stand-in about
    ''' eight listed programs: Exit during an install, with the updates window open and a check waiting
    ''' behind the install, ends the program once the setup has run, while the check is still asking
    ''' the web service about them.
    ''' </summary>
    <Fact>
    Public Sub ExitDuringAnInstallEndsTheProgramOnceTheSetupHasRun()
        Prepare()
        Dim appFolder As String = Path.Combine(ConfigFolder, "exit", "app")
        Dim dataFolder As String = Path.Combine(ConfigFolder, "exit", "data")
        Directory.CreateDirectory(appFolder)
        Directory.CreateDirectory(Path.Combine(dataFolder, "CyveBex", "DradaNiaUpdt"))
        ' The whole output folder is copied so that the child runs with its own config and
        ' listing, apart from the test's own.
        For Each fileName As String In Directory.GetFiles(OutputFolder)
            File.Copy(fileName, Path.Combine(appFolder, Path.GetFileName(fileName)))
        Next
        Dim config As String = Path.Combine(appFolder, "PrivaRex.exe.config")
        File.WriteAllText(config, File.ReadAllText(config).Replace("http://127.0.0.1:8731/", modMisc.gwebSvc.Endpoint.Address.Uri.GetLeftPart(UriPartial.Authority) & "/"))
        Dim listing As String = "[UpdateApps]" & vbLf & "AppCount=8" & vbLf
        For i As Integer = 1 To 8
            ' Eight programs sharing one ini give the check eight web service questions to work
            ' through after the install.
            listing &= "AppName" & i & "=ExitApp" & i & vbLf & "IniFile" & i & "=%ApplicationData%\ExitApp.ini" & vbLf & "VersionIniSection" & i & "=Program" & vbLf & "VersionIniKey" & i & "=Version" & vbLf
        Next
        File.WriteAllText(Path.Combine(appFolder, "ValreTro.dll.ini"), listing)
        File.Delete(InstalledIniFile)
        Dim programIni As String = Path.Combine(dataFolder, "ExitApp.ini")
        File.WriteAllText(programIni, "[Program]" & vbLf & "Version=1.0" & vbLf)
        AddReadyUpdate("ExitApp1", SetupScript(0, 3))
        ' The ready update is made here, copied into the child's data folder, then deleted
        ' locally, so only the child has it.
        File.Copy(Path.Combine(ConfigFolder, "CyveBex", "DradaNiaUpdt", "DradaNiaUpdates.xml"), Path.Combine(dataFolder, "CyveBex", "DradaNiaUpdt", "DradaNiaUpdates.xml"))
        DeleteUpdates("ExitApp1")

        Dim ownPort As String = GetSetting("DradaNiaUpdateManager", "Settings", "TCP Port")
        ' Clearing the stored port lets the wait below detect the moment the child publishes its
        ' own; Finally restores the test's port.
        SaveSetting("DradaNiaUpdateManager", "Settings", "TCP Port", "")
        Dim startInfo As New ProcessStartInfo(Path.Combine(appFolder, "PrivaRex.exe")) With {.UseShellExecute = False, .WorkingDirectory = appFolder}
        ' On Mono, the application data folder follows XDG_CONFIG_HOME, so the child's updates
        ' file and ExitApp.ini resolve under dataFolder.
        startInfo.EnvironmentVariables("XDG_CONFIG_HOME") = dataFolder
        Dim program As Process = Process.Start(startInfo)
        Try
            WaitUntil(Function() GetSetting("DradaNiaUpdateManager", "Settings", "TCP Port") <> "")
            Dim manager = CType(Activator.GetObject(GetType(DradaNiaUpdateManager), "tcp://localhost:" & GetSetting("DradaNiaUpdateManager", "Settings", "TCP Port") & "/DradaNiaUpdateManager"), DradaNiaUpdateManager)
            ' As a user does: the updates window is open, and a first check has run before the install.
            manager.ShowUpdatesList()
            manager.CheckUpdates(True)
            manager.InstallUpdates()
            ' Exit has to land while an install is running, so this waits until a status reads
            ' "Installing".
            WaitUntil(Function() manager.GetUpdateStatuses().Any(Function(s) s.Status = "Installing"))
            ' This second check waits behind the install and is still running when Exit arrives.
            manager.CheckUpdates(True)
            manager.ExitApplication()

            Assert.True(program.WaitForExit(60000))
            ' Version 2.0 in the ini shows that the setup ran and the version was written before
            ' the process ended.
            Assert.Equal("2.0", INIFile.GetValue("Program", "Version", programIni))
        Finally
            ' A child still running after a failure is killed, so it can't hold the port or files
            ' for later tests.
            If Not program.HasExited Then program.Kill()
            SaveSetting("DradaNiaUpdateManager", "Settings", "TCP Port", ownPort)
            File.Delete(InstalledIniFile)
        End Try
    End Sub

    <Fact>
    Public Sub RestartRunsShutdownThroughTheStandIn()
        StartPrivaRex()
        ' PATH is split on ":" and the first directory holding a shutdown file wins, so the test
        ' checks that its own script comes first and the machine's command never runs.
        Dim firstShutdown As String = Environment.GetEnvironmentVariable("PATH").Split(":"c).Select(Function(d) Path.Combine(d, "shutdown")).First(Function(f) File.Exists(f))
        Assert.Equal(Path.Combine(RepositoryFolder, "stubs", "path", "shutdown"), firstShutdown)
        ' Restart is made visible first so that the assertion below shows RestartComputer hides it
        ' again.
        OnUi(Sub() mnuRestart.Visible = True)

        RestartComputer()

        Dim log As String = Path.Combine(ConfigFolder, "shutdown.log")
        WaitUntil(Function() File.Exists(log))
        ' The script logs its invocation, so the log shows that the -r switch was passed.
        Assert.Contains("shutdown -r", File.ReadAllText(log))
        Assert.False(mnuRestart.Available)
    End Sub

    ''' <summary>
    ''' ZalroTo's example finds the published manager by its stored port, subscribes through the
    ''' listener and runs a check; the API's other calls go through the same published object.
    ''' </summary>
    <Fact>
    Public Sub ClientsUseThePublishedManagerAndGetItsEvents()
        StartPrivaRex()
        ' With Autoinstall off, the example's check doesn't install anything.
        SaveSetting("DradaNiaUpdateManager", "Settings", "Autoinstall", "False")
        Dim startInfo As New ProcessStartInfo(Path.Combine(OutputFolder, "ZalroToExample.exe")) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Using example As Process = Process.Start(startInfo)
            ' Output is read to the end before waiting, so a full pipe can't block the child while
            ' the test waits for it.
            Dim output As String = example.StandardOutput.ReadToEnd()
            Assert.True(example.WaitForExit(120000))
            Assert.Contains("Event: CheckingUpdates", output)
            Assert.Contains("Event: FinishedCheckingUpdates", output)
            Assert.Contains("UpdatesExist: ", output)
        End Using

        Dim port As String = GetSetting("DradaNiaUpdateManager", "Settings", "TCP Port")
        Dim manager = CType(Activator.GetObject(GetType(DradaNiaUpdateManager), "tcp://localhost:" & port & "/DradaNiaUpdateManager"), DradaNiaUpdateManager)
        ' A working web service is expected to answer with an empty string.
        Assert.Equal("", manager.TestWebService())
        Assert.False(manager.Installing)
        manager.ShowUpdatesList()
        ' PrivaRex runs inside the test process here, so the window opened through the remote call
        ' shows up among this process's open forms.
        Dim window As MainForm = Application.OpenForms.OfType(Of MainForm)().Single()
        Dim shown As Boolean
        OnUi(Sub()
                 shown = window.Visible
                 ' Hiding the window restores the starting state for other tests.
                 window.hideButton.PerformClick()
             End Sub)
        Assert.True(shown)
    End Sub

End Class
