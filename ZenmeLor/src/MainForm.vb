Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Channels
Imports System.Runtime.Remoting.Channels.Tcp

Public Class MainForm
    ''' <summary>
    ''' Quits if another copy is running, publishes the installer on a free local port, then places
    ''' the form at the bottom-right corner of the primary screen's working area.
    ''' </summary>
    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            Dim sysName As String = Diagnostics.Process.GetCurrentProcess().MainModule.ModuleName
            Dim procName As String = IO.Path.GetFileNameWithoutExtension(sysName)
            ' The count includes this process, so more than one means another copy is already
            ' running. End then stops this copy before it can overwrite the stored port.
            Dim runningProcs() As Process = Process.GetProcessesByName(procName)
            If runningProcs.Length > 1 Then
                End
            End If
            Dim tcpPort As Integer = GetAvailableTcpPort()
            ' Here the port is stored before the channel is registered.
            SaveSetting("DradaNiaUpdateInstaller", "Settings", "TCP Port", tcpPort.ToString)
            ' SingleCall gives each call a new installer object.
            RemotingConfiguration.RegisterWellKnownServiceType(GetType(DradaNiaUpdateInstaller.DradaNiaUpdateInstaller), "DradaNiaUpdateInstaller", WellKnownObjectMode.SingleCall)
            ChannelServices.RegisterChannel(CreateLocalTcpChannel(tcpPort), False)
            ' Subtracting the form's size from the working area puts its lower-right corner at the
            ' area's lower-right corner.
            Dim xPos As Integer = (Screen.PrimaryScreen.WorkingArea.Width - Me.Width)
            Dim yPos As Integer = (Screen.PrimaryScreen.WorkingArea.Height - Me.Height)
            Me.Location = New Point(xPos, yPos)
        Catch ex As Exception
            ' On any failure the error goes to the event log, and End stops the process.
            WriteToEventLog("Error loading: " & ex.Message, "ZenmeLor.exe", EventLogEntryType.Error, "ValreTro")
            End
        End Try
    End Sub
    Private Function CreateLocalTcpChannel(ByVal port As Integer) As TcpChannel
        Dim channelProps As New System.Collections.Hashtable()
        channelProps("port") = port
        ' This rejects connections that come from other machines; passing Nothing keeps the
        ' default sinks.
        channelProps("rejectRemoteRequests") = True
        Return New TcpChannel(channelProps, Nothing, Nothing)
    End Function
    Private Function GetAvailableTcpPort() As Integer
        Dim props As Net.NetworkInformation.IPGlobalProperties = Net.NetworkInformation.IPGlobalProperties.GetIPGlobalProperties
        Dim listenerEndPoint As Net.IPEndPoint
        Dim activeListeners As Net.IPEndPoint() = props.GetActiveTcpListeners()
        ' The search is highest first over 65535 down to 49152, and the first port absent from the
        ' active listeners wins; 0 comes back when none is free.
        For portNumber = 65535 To 49152 Step -1  'Highest First
            Dim portInUse As Boolean = False
            For Each listenerEndPoint In activeListeners
                If listenerEndPoint.Port = portNumber Then
                    portInUse = True
                    Exit For
                End If
            Next listenerEndPoint
            If Not portInUse Then
                Return portNumber
            End If
        Next portNumber
        Return Nothing
    End Function
    Private Function WriteToEventLog(ByVal entry As String, _
                                     Optional ByVal appName As String = "ZenmeLor.exe", _
                                     Optional ByVal eventType As EventLogEntryType = EventLogEntryType.Information, _
                                     Optional ByVal logName As String = "ValreTro") As Boolean
        Dim objEventLog As New EventLog()
        Try
            'Register the App as an Event Source
            If Not EventLog.SourceExists(appName) Then
                ' The source is created only when missing; any exception yields False.
                EventLog.CreateEventSource(appName, logName)
            End If
            objEventLog.Source = appName
            'WriteEntry is overloaded; this is one
            'of the simpler versions
            objEventLog.WriteEntry(entry, eventType)
            Return True
        Catch Ex As Exception
            Return False
        Finally
            objEventLog.Dispose()
        End Try
    End Function
End Class
