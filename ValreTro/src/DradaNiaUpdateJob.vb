Imports SharpBits.Base

''' <summary>
''' The part of an update that lives in its BITS job while the job exists.
''' </summary>
Partial Public Class DradaNiaUpdate

    ''' <summary>
    ''' An update with a live download job: it takes its ID from the job, so that the stored row and
    ''' the job share one GUID.
    ''' </summary>
    Friend Sub New(ByVal updateName As String, ByVal programName As String, ByVal installState As INSTALL_STATE, ByVal version As String, ByVal closeBeforeInstallAppTitleLike As String, ByVal closeBeforeInstallProcessName As String, ByVal localFilePath As String, ByVal remoteFilePath As String, ByVal job As BitsJob, ByVal installStartDate As Date)
        Me.New(updateName, programName, installState, version, closeBeforeInstallAppTitleLike, closeBeforeInstallProcessName, job.JobId, localFilePath, remoteFilePath, CType(job.State, DOWNLOAD_STATE), CType(job.Priority, DOWNLOAD_PRIORITY), installStartDate)
        _Job = job
    End Sub

    ''' <summary>
    ''' The job's state while there is a job, else the stored state.
    ''' </summary>
    Public ReadOnly Property DownloadState() As DOWNLOAD_STATE
        Get
            If _Job IsNot Nothing Then Return CType(_Job.State, DOWNLOAD_STATE)
            Return _DownloadState
        End Get
    End Property

    Public Property DownloadPriority() As DOWNLOAD_PRIORITY
        Get
            Return _DownloadPriority
        End Get
        Friend Set(ByVal value As DOWNLOAD_PRIORITY)
            If _Job IsNot Nothing Then _Job.Priority = CType(value, JobPriority)
            _DownloadPriority = value
            Save()
        End Set
    End Property

End Class
