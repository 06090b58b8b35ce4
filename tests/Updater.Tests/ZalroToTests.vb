Imports ValreTro
Imports Xunit
Imports ZalroTo

Public Class EventListenerTests

    ''' <summary>
    ''' The engine lives in another application domain; its events reach handlers in this one only
    ''' through the listener's Relay methods.
    ''' </summary>
    <Fact>
    Public Sub RelaysEngineEventsIntoTheClientDomain()
        ' The new domain reuses this domain's setup, so the engine assembly is loaded from the
        ' same folder.
        Dim engineDomain As AppDomain = AppDomain.CreateDomain("engine", Nothing, AppDomain.CurrentDomain.SetupInformation)
        Try
            ' CreateInstanceAndUnwrap gives a proxy here, while the manager object itself lives in
            ' engineDomain.
            Dim manager = CType(engineDomain.CreateInstanceAndUnwrap(GetType(DradaNiaUpdateManager).Assembly.FullName, GetType(DradaNiaUpdateManager).FullName), DradaNiaUpdateManager)
            Dim listener As New DradaNiaEventListener()
            Dim seen As New List(Of String)
            AddHandler listener.ShowUpdatesListRequested, Sub() seen.Add("list in " & AppDomain.CurrentDomain.FriendlyName)
            AddHandler listener.InsatallationCanceled, Sub(programName) seen.Add("canceled '" & programName & "'")
            ' The manager's events go to the listener's Relay methods, and the listener then
            ' raises its own events for the handlers in this domain.
            AddHandler manager.ShowUpdatesListRequested, AddressOf listener.RelayShowUpdatesListRequested
            AddHandler manager.InsatallationCanceled, AddressOf listener.RelayInsatallationCanceled

            manager.ShowUpdatesList()
            manager.CancelInstallation()

            ' The domain name in the first entry shows the handler ran in the client domain;
            ' CancelInstallation with no install under way reports an empty program name.
            Assert.Equal(New String() {"list in " & AppDomain.CurrentDomain.FriendlyName, "canceled ''"}, seen.ToArray())
        Finally
            ' The engine domain is unloaded in Finally, even if an assertion fails.
            AppDomain.Unload(engineDomain)
        End Try
    End Sub

End Class
