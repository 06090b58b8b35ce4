Imports System.Security.Permissions
Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Lifetime

<Serializable()> _
Public Class DradaNiaEventListener
    Inherits MarshalByRefObject

    ''' <summary>
    ''' Each event is raised only by its matching Relay method below, which passes its arguments
    ''' through to the handlers unchanged.
    ''' </summary>
    Public Event InstallationStarted(ByVal programName As String)
    Public Event InstallationStatusChanged(ByVal programName As String, ByVal updateName As String, ByVal version As String, ByVal status As String)
    Public Event InsatallationCanceled(ByVal programName As String)
    Public Event InstallationFinished(ByVal programName As String, ByVal restartRequired As Boolean)
    Public Event UpdatesReadyToInstall(ByVal programNames() As String)
    Public Event ErrorCheckingUpdates(ByVal errorMessage As String)
    Public Event CheckingUpdates()
    Public Event FinishedCheckingUpdates()
    Public Event ApplicationExitRequested()
    Public Event ShowUpdatesListRequested()

    'These methods are just used to relay the custom events to the primary application domain
    'Because the custom events aren't being serialized, they just break when trying to cross
    'applicaiton domain boundaries

    Public Sub RelayShowUpdatesListRequested()
        ' If no handler is attached, RaiseEvent does nothing, so a relay made before subscribing
        ' is silently dropped.
        RaiseEvent ShowUpdatesListRequested()
    End Sub

    Public Sub RelayApplicationExitRequested()
        RaiseEvent ApplicationExitRequested()
    End Sub

    Public Sub RelayErrorCheckingUpdates(ByVal errorMessage As String)
        RaiseEvent ErrorCheckingUpdates(errorMessage)
    End Sub

    Public Sub RelayInstallationStarted(ByVal programName As String)
        RaiseEvent InstallationStarted(programName)
    End Sub
    Public Sub RelayInstallationStatusChanged(ByVal programName As String, ByVal updateName As String, ByVal version As String, ByVal status As String)
        ' Status, version and update name are plain strings forwarded without checks, so their
        ' meaning is left to the handlers.
        RaiseEvent InstallationStatusChanged(programName, updateName, version, status)
    End Sub
    Public Sub RelayInsatallationCanceled(ByVal programName As String)
        RaiseEvent InsatallationCanceled(programName)
    End Sub
    Public Sub RelayInstallationFinished(ByVal programName As String, ByVal restartRequired As Boolean)
        RaiseEvent InstallationFinished(programName, restartRequired)
    End Sub
    Public Sub RelayUpdatesReadyToInstall(ByVal programNames() As String)
        RaiseEvent UpdatesReadyToInstall(programNames)
    End Sub
    Public Sub RelayCheckingUpdates()
        RaiseEvent CheckingUpdates()
    End Sub
    Public Sub RelayFinishedCheckingUpdates()
        RaiseEvent FinishedCheckingUpdates()
    End Sub

    ''' <summary>
    ''' Returning Nothing gives an infinite lease, so remoting never disconnects this listener; with
    ''' the default lease, calls from the other domain would start failing once the idle timeout
    ''' passed.
    ''' </summary>
    Public Overrides Function InitializeLifetimeService() As Object
        Return Nothing
    End Function
End Class
