Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Runtime.Remoting.Channels
Imports System.Runtime.Remoting.Channels.Tcp
Imports System.Threading
Imports PrivaRex
Imports ValreTro
Imports Xunit

' The engine keeps process-wide state (its update store, the BITS jobs, the published manager).
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What the tests share: ApplicationData in a folder of their own, the catalog web service stand-in
''' on a free loopback port, the shutdown stand-in first on PATH, and PrivaRex started once.
''' </summary>
Friend Module TestSupport

    Friend ReadOnly OutputFolder As String = Path.GetDirectoryName(New Uri(GetType(TestSupport).Assembly.CodeBase).LocalPath)
    Friend ReadOnly RepositoryFolder As String = Path.GetFullPath(Path.Combine(OutputFolder, "..", "..", "..", "..", ".."))
    Friend Const InstalledIniFile As String = "/usr/share/CyveBex/ValreTro.dll.ini"
    Friend ConfigFolder As String
    Friend ServiceDataFolder As String
    Private _service As Process
    Private _ui As Control

    Friend Sub Prepare()
        ' Every test calls Prepare, but the temp folder, environment, catalog process and channel
        ' registration must be set up only once per process, so a non-Nothing ConfigFolder returns
        ' at once.
        If ConfigFolder IsNot Nothing Then Exit Sub
        ' A fresh GUID folder under the temp path keeps each test run apart from earlier runs and
        ' from the user's own data.
        ConfigFolder = Path.Combine(Path.GetTempPath(), "updater-tests-" & Guid.NewGuid().ToString("N"))
        ' Pointing XDG_CONFIG_HOME at the temp folder puts ApplicationData there, so stored
        ' updates and settings start empty and stay out of the user's profile.
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", ConfigFolder)
        ' Prepends stubs/path with a colon separator, so a program found there is run before any
        ' of the same name later on PATH.
        Environment.SetEnvironmentVariable("PATH", Path.Combine(RepositoryFolder, "stubs", "path") & ":" & Environment.GetEnvironmentVariable("PATH"))
        Environment.SetEnvironmentVariable("SHUTDOWN_LOG", Path.Combine(ConfigFolder, "shutdown.log"))
        Directory.CreateDirectory(Path.GetDirectoryName(InstalledIniFile))
        ' Deleting any leftover installed ini makes settings tests start with no installed list;
        ' File.Delete does nothing when the file is missing.
        File.Delete(InstalledIniFile)

        ServiceDataFolder = Path.Combine(ConfigFolder, "service")
        Directory.CreateDirectory(ServiceDataFolder)
        ' The catalog test reads back DemoApp as version 2.0 with a URL ending in
        ' /files/DemoAppSetup.exe, so this line and the copied setup below must stay in step.
        File.WriteAllText(Path.Combine(ServiceDataFolder, "programs.txt"), "DemoApp|2.0|DemoAppSetup.exe" & vbLf)
        File.Copy(Path.Combine(OutputFolder, "Setup.exe"), Path.Combine(ServiceDataFolder, "DemoAppSetup.exe"))
        Dim port As Integer = FreePort()
        ' The port and the quoted data folder are passed as arguments; with UseShellExecute False
        ' the executable is started directly.
        _service = Process.Start(New ProcessStartInfo(Path.Combine(OutputFolder, "CatalogService.exe"), port & " """ & ServiceDataFolder & """") With {.UseShellExecute = False})
        ' Kills the catalog process when the test process exits, because nothing else stops it.
        AddHandler AppDomain.CurrentDomain.ProcessExit, Sub() _service.Kill()
        ' Blocks until the port accepts connections, up to WaitUntil's 30-second default, so the
        ' first web call does not race the service's startup.
        WaitUntil(Function() CanConnect(port))
        ' Repoints the engine's shared web-service client at the loopback port; every catalog
        ' lookup in the tests goes through modMisc.gwebSvc.
        modMisc.gwebSvc = New DradaNiaCatSvcRef.DradaNiaCatSvcSoapClient("DradaNiaCatSvcSoap", "http://127.0.0.1:" & port & "/DradaNiaCatSvc.asmx")
        ChannelServices.RegisterChannel(New TcpClientChannel("tests", Nothing), False)
    End Sub

    ''' <summary>Starts PrivaRex's AppContent once, on a window thread of its own, as Main does.</summary>
    Friend Sub StartPrivaRex()
        Prepare()
        ' _ui is set only on the window thread, so once it exists later calls return here.
        If _ui IsNot Nothing Then Exit Sub
        Dim ready As New ManualResetEvent(False)
        Dim uiThread As New Thread(Sub()
                                       readyToInstall = New String() {}
                                       Dim context As New AppContent()
                                       _ui = New Control()
                                       ' CreateControl gives the control a handle on the window
                                       ' thread; OnUi needs that handle to marshal calls with
                                       ' Invoke.
                                       _ui.CreateControl()
                                       ' Signals only after the handle exists, because
                                       ' Application.Run below blocks this thread in the message
                                       ' loop.
                                       ready.Set()
                                       Application.Run(context)
                                   End Sub)
        ' Windows Forms needs a single-threaded apartment on the thread that runs the message
        ' loop.
        uiThread.SetApartmentState(ApartmentState.STA)
        ' As a background thread the message loop does not keep the test process alive after the
        ' tests end.
        uiThread.IsBackground = True
        uiThread.Start()
        ' Fails the test after 60 seconds instead of hanging if building AppContent never returns.
        Assert.True(ready.WaitOne(60000), "PrivaRex did not start.")
    End Sub

    Friend Sub OnUi(ByVal action As Action)
        ' Runs the action synchronously on the window thread; StartPrivaRex must have run first,
        ' or _ui is Nothing.
        _ui.Invoke(action)
    End Sub

    Friend Function FreePort() As Integer
        ' Port 0 lets the system pick any free loopback port; the listener is stopped at once so
        ' the caller can bind that port.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Return port
    End Function

    Friend Function CanConnect(ByVal port As Integer) As Boolean
        Try
            ' A completed connect means something is listening; any failure, such as a refused
            ' connection, gives False.
            Using client As New TcpClient("127.0.0.1", port)
                Return True
            End Using
        Catch
            Return False
        End Try
    End Function

    Friend Sub WaitUntil(ByVal condition As Func(Of Boolean), Optional ByVal seconds As Integer = 30)
        Dim deadline As Date = Now.AddSeconds(seconds)
        ' Polls every 100 ms; with the default 30 seconds that is about 300 checks before the
        ' TimeoutException.
        Do Until condition()
            If Now > deadline Then Throw New TimeoutException("Condition not met in " & seconds & " s.")
            Thread.Sleep(100)
        Loop
    End Sub

    ''' <summary>A setup that only exits with the given code, as the installer host runs it.</summary>
    Friend Function SetupScript(ByVal exitCode As Integer, Optional ByVal seconds As Integer = 0) As String
        ' The exit code and a new GUID go into the name, so SetupScript(99) writes a distinct
        ' setup99-….sh on every call.
        Dim script As String = Path.Combine(ConfigFolder, "setup" & exitCode & "-" & Guid.NewGuid().ToString("N") & ".sh")
        File.WriteAllText(script, "#!/bin/sh" & vbLf & "sleep " & seconds & vbLf & "exit " & exitCode & vbLf)
        ' WriteAllText sets no execute bit, so chmod +x runs and is awaited before the path is
        ' returned.
        Process.Start("chmod", "+x """ & script & """").WaitForExit()
        Return script
    End Function

    ''' <summary>Stores a downloaded update that is ready to install, as CompleteDownload leaves it.</summary>
    Friend Function AddReadyUpdate(ByVal programName As String, ByVal setupPath As String) As DradaNiaUpdate
        ' The update is saved as a completed download that is ready to install, with the setup
        ' path as its file, so InstallUpdates can go straight to running it.
        Dim update As New DradaNiaUpdate("Program Update - " & programName, programName, DradaNiaUpdate.INSTALL_STATE.INSTALL_STATE_READY, "2.0", "", "", Guid.NewGuid(), setupPath, "http://127.0.0.1/none", DradaNiaUpdate.DOWNLOAD_STATE.DL_STATE_COMPLETED, DradaNiaUpdate.DOWNLOAD_PRIORITY.DL_PRIORITY_HIGH, Date.MinValue)
        update.Save()
        Return update
    End Function

    Friend Sub DeleteUpdates(ByVal programName As String)
        Dim updates() As DradaNiaUpdate = DradaNiaUpdates.Instance().GetUpdatesByProgramName(programName)
        ' Returning early when the store gives Nothing keeps cleanup in Finally blocks from
        ' throwing.
        If updates Is Nothing Then Exit Sub
        For Each update As DradaNiaUpdate In updates
            update.Delete()
        Next
    End Sub

End Module
