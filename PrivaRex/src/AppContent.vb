Imports System.Net.NetworkInformation
Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Channels
Imports System.Runtime.Remoting.Channels.Tcp
Imports System.Runtime.Serialization.Formatters
Imports System.Threading
Imports ValreTro

''' <summary>
''' Starts the updater: the engine, published for other programs over .NET Remoting, the tray icon
''' and its menu, the updates window and the timed checks. The engine's events fire on worker
''' threads; what must run on the window's thread is posted to it.
''' </summary>
Public Class AppContent
    Inherits ApplicationContext

    Private ReadOnly _ui As SynchronizationContext
    Private WithEvents _checkTimer As Windows.Forms.Timer

    Public Sub New()
        UpdateManager = New DradaNiaUpdateManager()
        PublishUpdateManager()

        MainMenu = New ContextMenuStrip()
        mnuDisplayForm = New ToolStripMenuItem("Show Updates", Nothing, Sub() ShowMainForm())
        mnuRestart = New ToolStripMenuItem("Restart", Nothing, Sub() RestartComputer()) With {.Visible = False}
        mnuSep1 = New ToolStripSeparator()
        mnuExit = New ToolStripMenuItem("Exit", Nothing, Sub() ExitApplication())
        MainMenu.Items.AddRange(New ToolStripItem() {mnuDisplayForm, mnuRestart, mnuSep1, mnuExit})
        Tray = New NotifyIcon() With {.Text = "CyveBex Updater", .ContextMenuStrip = MainMenu,
            .Icon = New Icon(GetType(AppContent).Assembly.GetManifestResourceStream("PrivaRex.Tray.ico"))}
        AddHandler Tray.BalloonTipClicked, Sub() ShowMainForm()
        AddHandler Application.ApplicationExit, Sub() Tray.Dispose()
        Tray.Visible = True

        InitMainForm()
        _ui = SynchronizationContext.Current

        AddHandler UpdateManager.UpdatesReadyToInstall, AddressOf OnUpdatesReadyToInstall
        AddHandler UpdateManager.InstallationStarted, AddressOf OnInstallationStarted
        AddHandler UpdateManager.InstallationStatusChanged, AddressOf ShowUpdateStatusInMainForm
        AddHandler UpdateManager.InstallationFinished, AddressOf OnInstallationEnded
        AddHandler UpdateManager.InsatallationCanceled, Sub(programName) OnInstallationEnded(programName, UpdateManager.RestartRequired)
        AddHandler UpdateManager.ShowUpdatesListRequested, Sub() ShowMainForm()
        AddHandler UpdateManager.ApplicationExitRequested, Sub() _ui.Post(Sub(state) ExitApplication(), Nothing)
        AddHandler UpdateManager.ErrorCheckingUpdates, Sub(errorMessage) WriteToEventLog(errorMessage, "PrivaRex.exe", EventLogEntryType.Error, "ValreTro")

        If GetSetting("DradaNiaUpdateManager", "Settings", "Autocheck", "True") <> "False" Then
            _checkTimer = New Windows.Forms.Timer() With {.Interval = My.MySettings.Default.UpdateCheckingMinutesInterval * 60000}
            _checkTimer.Start()
        End If
    End Sub

    ''' <summary>
    ''' Clients reach the engine by reference at tcp://localhost:port/DradaNiaUpdateManager, the port
    ''' being the highest free one from 65535 down, stored under DradaNiaUpdateManager\Settings. The
    ''' full type filter lets clients pass the delegates that subscribe them to its events.
    ''' </summary>
    Private Sub PublishUpdateManager()
        Dim listening = IPGlobalProperties.GetIPGlobalProperties().GetActiveTcpListeners().Select(Function(endPoint) endPoint.Port).ToList()
        Dim channelProps As New Hashtable()
        channelProps("port") = Enumerable.Range(49152, 65535 - 49152 + 1).Reverse().First(Function(port) Not listening.Contains(port))
        channelProps("rejectRemoteRequests") = True
        Dim serverProvider As New BinaryServerFormatterSinkProvider() With {.TypeFilterLevel = TypeFilterLevel.Full}
        ChannelServices.RegisterChannel(New TcpChannel(channelProps, New BinaryClientFormatterSinkProvider(), serverProvider), False)
        SaveSetting("DradaNiaUpdateManager", "Settings", "TCP Port", channelProps("port").ToString())
        RemotingServices.Marshal(UpdateManager, "DradaNiaUpdateManager")
    End Sub

    Private Sub _checkTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles _checkTimer.Tick
        UpdateManager.CheckUpdates()
    End Sub

    Private Sub OnUpdatesReadyToInstall(ByVal programNames() As String)
        readyToInstall = programNames
        If GetSetting("DradaNiaUpdateManager", "Settings", "Autoinstall", "False") = "True" AndAlso UpdateManager.ProgramsToBeUpdatedAreNotRunning() Then
            InstallUpdates()
        Else
            EnableInstallButtonOnMainForm()
            _ui.Post(Sub(state) Tray.ShowBalloonTip(10000, "CyveBex Updater", "Updates are ready to be installed. Click here to see them.", ToolTipIcon.Info), Nothing)
        End If
    End Sub

    Private Sub OnInstallationStarted(ByVal programName As String)
        DisableInstallButtonOnMainForm()
        MoveMainFormOutOfTheWay()
        CheckInstallStateOnMainForm()
    End Sub

    ''' <summary>
    ''' An install that finished or was canceled: the Restart item shows while a restart is required,
    ''' and an Exit asked for during the install ends the program now.
    ''' </summary>
    Private Sub OnInstallationEnded(ByVal programName As String, ByVal restart As Boolean)
        restartRequired = restart
        CheckInstallStateOnMainForm()
        _ui.Post(Sub(state)
                     mnuRestart.Visible = restartRequired
                     If exitRequested Then Application.Exit()
                 End Sub, Nothing)
    End Sub

End Class
