' A small client of the updater's API: it finds the running PrivaRex's published
' DradaNiaUpdateManager, has a DradaNiaEventListener relay the manager's events into this domain,
' runs a check and prints what it finds.
Imports System.Runtime.Remoting.Channels
Imports System.Runtime.Remoting.Channels.Tcp
Imports System.Runtime.Serialization.Formatters
Imports System.Threading
Imports ValreTro
Imports ZalroTo

Module Example

    ''' <summary>
    ''' Registers a channel before anything else, subscribes before checking so that CheckingUpdates
    ''' can't be missed, waits for the finishing event, prints the manager's state, then
    ''' unsubscribes last.
    ''' </summary>
    Sub Main()
        ' Port 0 takes any free port: the manager calls the listener back through it.
        Dim channelProps As New Hashtable()
        channelProps("port") = 0
        ' The server sink deserializes the calls the manager makes back into this domain; Full
        ' lifts the default Low level's refusal of types such as delegates and object references.
        Dim serverProvider As New BinaryServerFormatterSinkProvider() With {.TypeFilterLevel = TypeFilterLevel.Full}
        ' Without a listening channel here, the manager would have nowhere to deliver the Relay
        ' calls; False leaves the channel without remoting's built-in security.
        ChannelServices.RegisterChannel(New TcpChannel(channelProps, New BinaryClientFormatterSinkProvider(), serverProvider), False)

        ' The manager's process stores its port under this key; "65535" is used only when nothing
        ' has been stored.
        Dim port As String = GetSetting("DradaNiaUpdateManager", "Settings", "TCP Port", "65535")
        ' GetObject only builds a proxy, and nothing is contacted until the first call, so a wrong
        ' port shows up at Subscribe rather than here.
        Dim manager As DradaNiaUpdateManager = CType(Activator.GetObject(GetType(DradaNiaUpdateManager), "tcp://localhost:" & port & "/DradaNiaUpdateManager"), DradaNiaUpdateManager)
        ' These lambdas attach to the listener in this domain; the manager itself only ever
        ' receives the listener's Relay methods, through Subscribe.
        Dim listener As New DradaNiaEventListener()
        ' This stays set once signalled, so the wait below returns at once even if the check
        ' finished before it began.
        Dim finished As New ManualResetEvent(False)

        AddHandler listener.CheckingUpdates, Sub() Console.WriteLine("Event: CheckingUpdates")
        AddHandler listener.FinishedCheckingUpdates, Sub()
                                                         Console.WriteLine("Event: FinishedCheckingUpdates")
                                                         ' This releases the WaitOne after CheckUpdates.
                                                         finished.Set()
                                                     End Sub
        ' The names are joined with ", ", so {"A", "B"} prints as "A, B".
        AddHandler listener.UpdatesReadyToInstall, Sub(programNames) Console.WriteLine("Event: UpdatesReadyToInstall " & String.Join(", ", programNames))
        AddHandler listener.ErrorCheckingUpdates, Sub(errorMessage) Console.WriteLine("Event: ErrorCheckingUpdates " & errorMessage)
        AddHandler listener.InstallationStarted, Sub(programName) Console.WriteLine("Event: InstallationStarted " & programName)
        AddHandler listener.InstallationStatusChanged, Sub(programName, updateName, version, status) Console.WriteLine("Event: InstallationStatusChanged " & programName & " " & updateName & " " & version & " " & status)
        ' The misspelled name is the event as declared, so it must be kept as it stands.
        AddHandler listener.InsatallationCanceled, Sub(programName) Console.WriteLine("Event: InsatallationCanceled " & programName)
        ' Concatenating the Boolean prints "True" or "False".
        AddHandler listener.InstallationFinished, Sub(programName, restartRequired) Console.WriteLine("Event: InstallationFinished " & programName & " " & restartRequired)
        AddHandler listener.ShowUpdatesListRequested, Sub() Console.WriteLine("Event: ShowUpdatesListRequested")
        AddHandler listener.ApplicationExitRequested, Sub() Console.WriteLine("Event: ApplicationExitRequested")
        Subscribe(manager, listener)

        manager.CheckUpdates()
        ' The wait's result is ignored, so after five minutes without the event the run goes on
        ' and prints whatever the manager then reports.
        finished.WaitOne(TimeSpan.FromMinutes(5))
        Console.WriteLine("UpdatesExist: " & manager.UpdatesExist())
        For Each s As DradaNiaUpdateStatus In manager.GetUpdateStatuses()
            Console.WriteLine(s.ProgramName & " | " & s.UpdateName & " | " & s.Version & " | " & s.Status)
        Next

        ' The manager would otherwise go on calling a listener that is gone.
        Unsubscribe(manager, listener)
    End Sub

    ''' <summary>
    ''' Each AddHandler on the proxy hands the manager a delegate to one of the listener's Relay
    ''' methods, which the manager then calls back over the channel registered above.
    ''' </summary>
    Private Sub Subscribe(ByVal manager As DradaNiaUpdateManager, ByVal listener As DradaNiaEventListener)
        AddHandler manager.CheckingUpdates, AddressOf listener.RelayCheckingUpdates
        AddHandler manager.FinishedCheckingUpdates, AddressOf listener.RelayFinishedCheckingUpdates
        AddHandler manager.UpdatesReadyToInstall, AddressOf listener.RelayUpdatesReadyToInstall
        AddHandler manager.ErrorCheckingUpdates, AddressOf listener.RelayErrorCheckingUpdates
        AddHandler manager.InstallationStarted, AddressOf listener.RelayInstallationStarted
        AddHandler manager.InstallationStatusChanged, AddressOf listener.RelayInstallationStatusChanged
        AddHandler manager.InsatallationCanceled, AddressOf listener.RelayInsatallationCanceled
        AddHandler manager.InstallationFinished, AddressOf listener.RelayInstallationFinished
        AddHandler manager.ShowUpdatesListRequested, AddressOf listener.RelayShowUpdatesListRequested
        AddHandler manager.ApplicationExitRequested, AddressOf listener.RelayApplicationExitRequested
    End Sub

    ''' <summary>
    ''' New AddressOf delegates compare equal to the ones added because their target and method
    ''' match, so this removes them; it has to mirror Subscribe event for event, or an event left
    ''' out keeps calling.
    ''' </summary>
    Private Sub Unsubscribe(ByVal manager As DradaNiaUpdateManager, ByVal listener As DradaNiaEventListener)
        RemoveHandler manager.CheckingUpdates, AddressOf listener.RelayCheckingUpdates
        RemoveHandler manager.FinishedCheckingUpdates, AddressOf listener.RelayFinishedCheckingUpdates
        RemoveHandler manager.UpdatesReadyToInstall, AddressOf listener.RelayUpdatesReadyToInstall
        RemoveHandler manager.ErrorCheckingUpdates, AddressOf listener.RelayErrorCheckingUpdates
        RemoveHandler manager.InstallationStarted, AddressOf listener.RelayInstallationStarted
        RemoveHandler manager.InstallationStatusChanged, AddressOf listener.RelayInstallationStatusChanged
        RemoveHandler manager.InsatallationCanceled, AddressOf listener.RelayInsatallationCanceled
        RemoveHandler manager.InstallationFinished, AddressOf listener.RelayInstallationFinished
        RemoveHandler manager.ShowUpdatesListRequested, AddressOf listener.RelayShowUpdatesListRequested
        RemoveHandler manager.ApplicationExitRequested, AddressOf listener.RelayApplicationExitRequested
    End Sub

End Module
