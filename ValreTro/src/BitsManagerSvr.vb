' Wraps one shared SharpBits BitsManager for the process, created on the first Instance call with
' double-checked locking. The constructor lists the current user's BITS jobs once and caches them.
' GetJobs() returns that cache until GetJobs(True) replaces it.
Imports SharpBits.Base

Class BitsManagerSvr
    '---------
    ' SINGLE-
    ' TON OBJ
    '---------
    Private Shared _this As BitsManagerSvr
    ' Singleton Lock
    Private Shared ReadOnly SyncLock_LOCK As New Object()

    Protected Sub New()
        _bm = New BitsManager()
        _jobs = _bm.EnumJobs(JobOwner.CurrentUser)
    End Sub
    Public Shared Function Instance() As BitsManagerSvr
        If (_this Is Nothing) Then
            SyncLock (SyncLock_LOCK)
                ' Checked again under the lock: another thread may have made it meanwhile.
                If (_this Is Nothing) Then
                    _this = New BitsManagerSvr()
                End If
            End SyncLock
        End If
        Return _this
    End Function

    Private _bm As BitsManager
    Private _jobs As BitsJobs

    Public Function GetBitsManager() As BitsManager
        Return _bm
    End Function

    Public Function GetJobs() As BitsJobs
        Return _jobs
    End Function

    Public Function GetJobs(ByVal refresh As Boolean) As BitsJobs
        If (refresh) Then
            _jobs = _bm.EnumJobs(JobOwner.CurrentUser)
        End If
        ' Returns a fresh listing rather than _jobs. refresh only decides whether the cached list
        ' is replaced as well.
        Return _bm.EnumJobs(JobOwner.CurrentUser)
    End Function
End Class
