' Stand-in for SharpBits.Base, the wrapper of BITS (Windows' Background Intelligent Transfer
' Service), which can't be had here. It holds only the members the updater calls and does the real
' work: a job downloads its file in the background through WebClient into a temporary file beside
' its local path, which reaches the local path when the job is completed. As with BITS, jobs are
' shared by every BitsManager of the process; unlike BITS, they last only as long as the process.
Imports System.IO
Imports System.Net

Public Enum JobOwner
    CurrentUser = 0
End Enum

Public Enum JobType
    Download = 0
End Enum

Public Enum JobPriority
    Foreground = 0
    High = 1
    Normal = 2
    Low = 3
End Enum

Public Enum JobState
    Queued = 0
    Connecting = 1
    Transferring = 2
    Suspended = 3
    [Error] = 4
    TransientError = 5
    Transferred = 6
    Acknowledged = 7
    Cancelled = 8
End Enum

Public Class JobProgress
    Public Property BytesTransferred As Long
    Public Property BytesTotal As Long
End Class

''' <summary>The jobs of one enumeration, keyed by their id.</summary>
Public Class BitsJobs
    Inherits Dictionary(Of Guid, BitsJob)
End Class

Public Class BitsManager
    Friend Shared ReadOnly Jobs As New Dictionary(Of Guid, BitsJob)

    Public Function EnumJobs(ByVal owner As JobOwner) As BitsJobs
        Dim list As New BitsJobs
        SyncLock Jobs
            For Each pair In Jobs
                list.Add(pair.Key, pair.Value)
            Next
        End SyncLock
        Return list
    End Function

    Public Function CreateJob(ByVal displayName As String, ByVal jobType As JobType) As BitsJob
        Dim job As New BitsJob()
        SyncLock Jobs
            Jobs.Add(job.JobId, job)
        End SyncLock
        Return job
    End Function
End Class

Public Class BitsJob
    Private ReadOnly _progress As New JobProgress
    Private _client As WebClient
    Private _remoteUrl, _localPath As String

    Friend Sub New()
        JobId = Guid.NewGuid()
        Priority = JobPriority.Normal
        State = JobState.Suspended
    End Sub

    Public ReadOnly Property JobId As Guid
    Public Property Priority As JobPriority
    Public Property State As JobState

    Public ReadOnly Property Progress As JobProgress
        Get
            Return _progress
        End Get
    End Property

    Private ReadOnly Property TemporaryPath As String
        Get
            Return _localPath & ".bitstmp"
        End Get
    End Property

    Public Sub AddFile(ByVal remoteUrl As String, ByVal localPath As String)
        _remoteUrl = remoteUrl
        _localPath = localPath
    End Sub

    ''' <summary>Starts the transfer in the background: Queued, Transferring, then Transferred or Error.</summary>
    Public Sub [Resume]()
        If State <> JobState.Suspended Then Exit Sub
        State = JobState.Queued
        _client = New WebClient()
        ' WebClient posts its events to the thread pool, so a progress report can arrive after the
        ' completion: it is ignored once the transfer has ended.
        AddHandler _client.DownloadProgressChanged,
            Sub(sender, e)
                SyncLock _progress
                    If State > JobState.Transferring Then Exit Sub
                    State = JobState.Transferring
                    _progress.BytesTransferred = e.BytesReceived
                    _progress.BytesTotal = e.TotalBytesToReceive
                End SyncLock
            End Sub
        AddHandler _client.DownloadFileCompleted,
            Sub(sender, e)
                SyncLock _progress
                    If e.Cancelled Then Exit Sub
                    If e.Error IsNot Nothing Then
                        State = JobState.Error
                    Else
                        _progress.BytesTransferred = New FileInfo(TemporaryPath).Length
                        _progress.BytesTotal = _progress.BytesTransferred
                        State = JobState.Transferred
                    End If
                End SyncLock
            End Sub
        _client.DownloadFileAsync(New Uri(_remoteUrl), TemporaryPath)
    End Sub

    ''' <summary>Puts the transferred file at its local path and ends the job.</summary>
    Public Sub Complete()
        If State <> JobState.Transferred Then Throw New InvalidOperationException("The job's transfer has not finished.")
        If File.Exists(_localPath) Then File.Delete(_localPath)
        File.Move(TemporaryPath, _localPath)
        State = JobState.Acknowledged
        Remove()
    End Sub

    ''' <summary>Stops the transfer, removes the temporary file and ends the job.</summary>
    Public Sub Cancel()
        If _client IsNot Nothing Then _client.CancelAsync()
        State = JobState.Cancelled
        If _localPath IsNot Nothing AndAlso File.Exists(TemporaryPath) Then File.Delete(TemporaryPath)
        Remove()
    End Sub

    Private Sub Remove()
        SyncLock BitsManager.Jobs
            BitsManager.Jobs.Remove(JobId)
        End SyncLock
    End Sub
End Class
