' Keeps the table of known updates in one shared in-memory DataSet, which is loaded when the
' singleton is first requested and written back through SaveToFile. Lookups turn rows into
' DradaNiaUpdate objects through GetUpdateFromRecord, which pairs a row with a current-user BITS
' job of the same GUID when BitsManagerSvr's cached job list has one. Name and state queries use
' DataViews that are created on first use and then kept. Public methods take the same
' SyncLock_LOCK that guards construction. Because SyncLock is reentrant, methods holding it can
' call each other, and the private row finders rely on their callers holding it.
Imports SharpBits.Base

<Serializable()> _
Public Class DradaNiaUpdates

    '-----------
    'SINGLETON
    '-----------
    Private Shared _this As DradaNiaUpdates
    ' Singleton Lock
    Private Shared ReadOnly SyncLock_LOCK As New Object()

    ''' <summary>
    ''' If LoadUpdatesDataSet reports False, the constructor throws instead of leaving an empty
    ''' table. Instance then leaves _this as Nothing, so the next Instance call tries the load
    ''' again. Every other member works on Tables(0) of this DataSet.
    ''' </summary>
    Protected Sub New()
        _ds = New DataSet()
        If Not LoadUpdatesDataSet(_ds) Then
            Throw New Exception("Unable to load updates dataset.")
        End If

        _CurrentInstallID = Guid.Empty
    End Sub
    Friend Shared Function Instance() As DradaNiaUpdates
        If (_this Is Nothing) Then
            SyncLock (SyncLock_LOCK)
                ' Checked again under the lock: another thread may have made it meanwhile.
                If (_this Is Nothing) Then
                    _this = New DradaNiaUpdates()
                End If
            End SyncLock
        End If
        Return _this
    End Function

    '---------------------
    'DataSet Definitions
    '---------------------
    Private _ds As DataSet
    ''' <summary>
    ''' Not locked. Rows that were deleted but not yet accepted are still included in the count.
    ''' </summary>
    Public ReadOnly Property Count() As Integer
        Get
            Count = _ds.Tables(0).Rows.Count
        End Get
    End Property

    ''' <summary>
    ''' Looks the GUID up through the table's primary key without taking the lock. Rows.Find returns
    ''' Nothing when no row matches and throws if the table has no primary key.
    ''' </summary>
    Friend Function GetRow(ByVal g As Guid) As DataRow
        Dim dt As DataTable = _ds.Tables(0)
        GetRow = dt.Rows.Find(g)
    End Function

    ''' <summary>
    ''' Maps a zero-based position in Tables(0).Rows to an update. A negative or too-large index, or
    ''' an empty table, gives Nothing. With 3 rows, index 2 returns the last row and index 3 returns
    ''' Nothing.
    ''' </summary>
    Public Function GetUpdate(ByVal index As Integer) As DradaNiaUpdate
        GetUpdate = Nothing
        SyncLock (SyncLock_LOCK)
            Dim dt As DataTable = _ds.Tables(0)

            Dim nRows As Integer = dt.Rows.Count
            If nRows > 0 Then
                If (index >= 0 And index < nRows) Then
                    Dim dr As DataRow = dt.Rows(index)
                    GetUpdate = GetUpdateFromRecord(dr)
                End If
            End If
        End SyncLock
    End Function

    ''' <summary>
    ''' The lookup goes through the primary key, so at most one update comes back, and an unknown
    ''' GUID gives Nothing.
    ''' </summary>
    Public Function GetUpdate(ByVal id As Guid) As DradaNiaUpdate
        GetUpdate = Nothing
        SyncLock (SyncLock_LOCK)
            Dim dt As DataTable = _ds.Tables(0)
            Dim nRows As Integer = dt.Rows.Count
            If nRows > 0 Then ' not empty, search for a specific row
                Dim r As DataRow = dt.Rows.Find(id)
                If r IsNot Nothing Then
                    GetUpdate = GetUpdateFromRecord(r)
                End If
            End If
        End SyncLock
    End Function

    Public Function GetUpdate(ByVal idString As String) As DradaNiaUpdate
        GetUpdate = Nothing
        SyncLock (SyncLock_LOCK)
            Dim dt As DataTable = _ds.Tables(0)
            Dim nRows As Integer = dt.Rows.Count
            If nRows > 0 Then
                ' The string is parsed only when the table has rows, so a malformed id on
                ' an empty table returns Nothing; otherwise New Guid throws.
                Dim id As Guid = New Guid(idString)
                ' The Guid overload is called while SyncLock_LOCK is already held, which works
                ' because SyncLock can be re-entered on the same thread.
                GetUpdate = GetUpdate(id)
            End If
        End SyncLock
    End Function

    ''' <summary>
    ''' The sorted view is built once and kept, and a DataView follows its table, so rows added
    ''' later are found too. DataView.Find returns the row's index in the view, or -1, so any
    ''' non-negative result means at least one row has this UpdateName.
    ''' </summary>
    Public Function UpdateNameExists(ByVal updateName As String) As Boolean
        Dim nFound As Integer
        SyncLock (SyncLock_LOCK)
            If (_dvUpdateName Is Nothing) Then
                _dvUpdateName = New DataView(_ds.Tables(0))
                _dvUpdateName.Sort = "UpdateName"
            End If
            nFound = _dvUpdateName.Find(updateName)
            Return nFound >= 0
        End SyncLock
    End Function

    ''' <summary>
    ''' Same scheme as UpdateNameExists, on a separate view sorted by ProgramName that
    ''' GetUpdatesByProgramName shares.
    ''' </summary>
    Public Function UpdateProgramNameExists(ByVal programName As String) As Boolean
        Dim nFound As Integer
        SyncLock (SyncLock_LOCK)
            If (_dvProgramName Is Nothing) Then
                _dvProgramName = New DataView(_ds.Tables(0))
                _dvProgramName.Sort = "ProgramName"
            End If
            nFound = _dvProgramName.Find(programName)
            Return nFound >= 0
        End SyncLock
    End Function

    ''' <summary>
    ''' Starts as Guid.Empty from the constructor and is read and written without the lock.
    ''' </summary>
    Private _CurrentInstallID As Guid
    Friend Property CurrentInstallID() As Guid
        Get
            Return _CurrentInstallID
        End Get
        Set(ByVal value As Guid)
            _CurrentInstallID = value
        End Set
    End Property

    Private _working As Boolean

    '------------------
    ' DradaNiaUpdates Rows
    '------------------
    Public Function GetAllUpdates() As DradaNiaUpdate()
        ' Returns Nothing rather than an empty array when the table has no rows, so
        ' ChangeDownloadPriority and Purge test for Nothing. With 4 rows, the array is sized 0 To
        ' 3 and filled in table order.
        SyncLock (SyncLock_LOCK)
            Dim dt As DataTable = _ds.Tables(0)
            Dim nRows As Integer = dt.Rows.Count
            If nRows > 0 Then
                Dim rc(0 To nRows - 1) As DradaNiaUpdate
                Dim n As Integer = 0
                For Each r As DataRow In dt.Rows
                    rc(n) = GetUpdateFromRecord(r)
                    n = n + 1
                Next r
                Return rc
            Else
                Return Nothing
            End If
        End SyncLock
    End Function

    ''' <summary>
    ''' FindRows gives an empty array when no row matches. That case is turned into Nothing here, as
    ''' in GetAllUpdates.
    ''' </summary>
    Public Function GetUpdatesByName(ByVal updateName As String) As DradaNiaUpdate()

        SyncLock (SyncLock_LOCK)
            If (_dvUpdateName Is Nothing) Then
                _dvUpdateName = New DataView(_ds.Tables(0))
                _dvUpdateName.Sort = "UpdateName"
            End If
            Dim dra As DataRowView() = _dvUpdateName.FindRows(updateName)
            Dim nRows As Integer = dra.Count
            If nRows > 0 Then
                Dim rc(0 To nRows - 1) As DradaNiaUpdate
                Dim n As Integer = 0
                For Each rv As DataRowView In dra
                    Dim r As DataRow = rv.Row
                    rc(n) = GetUpdateFromRecord(r)
                    n = n + 1
                Next rv
                Return rc
            Else
                Return Nothing
            End If
        End SyncLock
    End Function

    ''' <summary>
    ''' Works like GetUpdatesByName, on the ProgramName view.
    ''' </summary>
    Public Function GetUpdatesByProgramName(ByVal updateProgramName As String) As DradaNiaUpdate()

        SyncLock (SyncLock_LOCK)
            If (_dvProgramName Is Nothing) Then
                _dvProgramName = New DataView(_ds.Tables(0))
                _dvProgramName.Sort = "ProgramName"
            End If
            Dim dra As DataRowView() = _dvProgramName.FindRows(updateProgramName)
            Dim nRows As Integer = dra.Count
            If nRows > 0 Then
                Dim rc(0 To nRows - 1) As DradaNiaUpdate
                Dim n As Integer = 0
                For Each rv As DataRowView In dra
                    Dim r As DataRow = rv.Row
                    rc(n) = GetUpdateFromRecord(r)
                    n = n + 1
                Next rv
                Return rc
            Else
                Return Nothing
            End If
        End SyncLock

    End Function


    ''' <summary>
    ''' Shared by GetUpdatesByDownloadState and GetRowsByDownloadState, so whichever of them runs
    ''' first creates the view.
    ''' </summary>
    Private _dvDownloadState As DataView
    Public Function GetUpdatesByDownloadState(ByVal downloadState As DradaNiaUpdate.DOWNLOAD_STATE) As DradaNiaUpdate()
        SyncLock (SyncLock_LOCK)
            If _dvDownloadState Is Nothing Then
                _dvDownloadState = New DataView(_ds.Tables(0))
                _dvDownloadState.Sort = "DownloadState"
            End If
            Dim dra As DataRowView() = _dvDownloadState.FindRows(downloadState)
            Dim nRows As Integer = dra.Count
            If nRows > 0 Then
                Dim rc(0 To nRows - 1) As DradaNiaUpdate
                Dim n As Integer = 0
                For Each rv As DataRowView In dra
                    Dim r As DataRow = rv.Row
                    rc(n) = GetUpdateFromRecord(r)
                    n = n + 1
                Next rv
                Return rc
            Else
                Return Nothing
            End If
        End SyncLock
    End Function

    ''' <summary>
    ''' Takes no lock and returns the raw row views instead of updates, so that Purge, which holds
    ''' SyncLock_LOCK, can delete the rows directly.
    ''' </summary>
    Private Function GetRowsByDownloadState(ByVal downloadState As DradaNiaUpdate.DOWNLOAD_STATE) As DataRowView()
        If (_dvDownloadState Is Nothing) Then
            _dvDownloadState = New DataView(_ds.Tables(0))
            _dvDownloadState.Sort = "DownloadState"
        End If
        Dim dra As DataRowView() = _dvDownloadState.FindRows(downloadState)
        Return dra
    End Function

    Private _dvInstallState As DataView
    ''' <summary>
    ''' Same as GetRowsByDownloadState, but on a view sorted by InstallState. Only Purge calls it.
    ''' </summary>
    Private Function GetRowsByInstallState(ByVal installState As DradaNiaUpdate.INSTALL_STATE) As DataRowView()
        If (_dvInstallState Is Nothing) Then
            _dvInstallState = New DataView(_ds.Tables(0))
            _dvInstallState.Sort = "InstallState"
        End If
        Dim dra As DataRowView() = _dvInstallState.FindRows(installState)
        Return dra
    End Function


    ''' <summary>
    ''' An empty programName selects every update, and any other value selects only the updates with
    ''' that ProgramName. A Nothing programName throws at the Length test.
    ''' </summary>
    Friend Sub ChangeDownloadPriority(ByVal programName As String, ByVal newPriority As DradaNiaUpdate.DOWNLOAD_PRIORITY)
        SyncLock (SyncLock_LOCK)
            Dim aUpdates() As DradaNiaUpdate
            If (programName.Length = 0) Then
                aUpdates = GetAllUpdates()
            Else
                aUpdates = GetUpdatesByProgramName(programName)
            End If
            ' An empty table, or no update for that program, ends the method with nothing changed.
            If aUpdates Is Nothing Then Exit Sub
            For Each u As DradaNiaUpdate In aUpdates
                ' Updates that are already cancelled, transferred or completed keep their
                ' priority. Every other download state, including error, gets newPriority.
                Select Case u.DownloadState
                    Case DradaNiaUpdate.DOWNLOAD_STATE.DL_STATE_CANCELLED
                        Continue For
                    Case DradaNiaUpdate.DOWNLOAD_STATE.DL_STATE_TRANSFERRED
                        Continue For
                    Case DradaNiaUpdate.DOWNLOAD_STATE.DL_STATE_COMPLETED
                        Continue For
                End Select
                u.DownloadPriority = newPriority
            Next u
        End SyncLock
    End Sub

    ''' <summary>
    ''' AcceptChanges first makes pending deletions final and marks added or edited rows as
    ''' unchanged, so SaveUpdatesDataSet receives only current rows. The method returns whatever
    ''' SaveUpdatesDataSet reports.
    ''' </summary>
    Friend Function SaveToFile() As Boolean
        SyncLock (SyncLock_LOCK)
            _ds.Tables(0).AcceptChanges()
            Return SaveUpdatesDataSet(_ds)
        End SyncLock
    End Function

    ''' <summary>
    ''' Removes rows in four passes: download state cancelled, then download state error, then
    ''' install state error, then install state installed. Updates whose IsStillValid is False are
    ''' then removed through their own Delete. Any exception ends the work silently. The file is
    ''' rewritten only when one of the four passes deleted rows, even if a later step threw.
    ''' </summary>
    Friend Sub Purge()
        SyncLock (SyncLock_LOCK)
            Dim bChanges As Boolean
            bChanges = False
            Try

                Dim rows As DataRowView() = GetRowsByDownloadState(DradaNiaUpdate.DOWNLOAD_STATE.DL_STATE_CANCELLED)
                If Not rows Is Nothing Then
                    If (rows.Count > 0) Then
                        ' FindRows returned an array, so deleting rows while looping over it
                        ' leaves the loop undisturbed.
                        For Each rv As DataRowView In rows
                            rv.Delete()
                        Next rv
                        bChanges = True
                    End If

                End If

                rows = GetRowsByDownloadState(DradaNiaUpdate.DOWNLOAD_STATE.DL_STATE_ERROR)
                If Not rows Is Nothing Then
                    If (rows.Count > 0) Then
                        For Each rv As DataRowView In rows
                            rv.Delete()
                        Next rv
                        bChanges = True
                    End If
                End If

                rows = GetRowsByInstallState(DradaNiaUpdate.INSTALL_STATE.INSTALL_STATE_ERROR)
                If Not rows Is Nothing Then
                    If (rows.Count > 0) Then
                        For Each rv As DataRowView In rows
                            rv.Delete()
                        Next rv
                        bChanges = True
                    End If
                End If

                rows = GetRowsByInstallState(DradaNiaUpdate.INSTALL_STATE.INSTALL_STATE_INSTALLED)
                If Not rows Is Nothing Then
                    If (rows.Count > 0) Then
                        For Each rv As DataRowView In rows
                            rv.Delete()
                        Next rv
                        bChanges = True
                    End If
                End If

                ' Rows deleted above can't be read, so their deletion is accepted first.
                If bChanges Then _ds.Tables(0).AcceptChanges()
                Dim allUpdates As DradaNiaUpdate() = GetAllUpdates()
                If Not allUpdates Is Nothing Then
                    For Each update As DradaNiaUpdate In allUpdates
                        If Not update.IsStillValid Then
                            update.Delete()
                        End If
                    Next
                End If

            Catch ex As Exception

            End Try

            If (bChanges) Then
                SaveToFile()
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Adds one update record and then saves the whole dataset. The result is True only when both
    ''' the add and SaveToFile succeed. The three state values are stored as raw Byte values, in the
    ''' same form GetUpdateFromRecord reads back. The row is filled in before the lock is taken.
    ''' </summary>
    Friend Function AddRow(ByVal id As System.Guid, _
                    ByVal updateName As String, _
                    ByVal programName As String, _
                    ByVal installState As Byte, _
                    ByVal version As String, _
                    ByVal closeBeforeInstallAppTitleLike As String, _
                    ByVal closeBeforeInstallProcessName As String, _
                    ByVal localFilePath As String, _
                    ByVal remoteFilePath As String, _
                    ByVal downloadPriority As Byte, _
                    ByVal downloadState As Byte, _
                    ByVal installStartDate As DateTime) As Boolean
        Try


            Dim dt = _ds.Tables(0)
            Dim newRow As DataRow
            newRow = dt.NewRow
            newRow("GUID") = id
            newRow("UpdateName") = updateName
            newRow("ProgramName") = programName
            newRow("Version") = version
            newRow("InstallState") = installState
            newRow("CloseBeforeInstallAppTitleLike") = closeBeforeInstallAppTitleLike
            newRow("CloseBeforeInstallProcessName") = closeBeforeInstallProcessName
            newRow("DownloadPriority") = downloadPriority
            newRow("DownloadState") = downloadState
            newRow("LocalFilePath") = localFilePath
            newRow("RemoteFilePath") = remoteFilePath
            newRow("InstallStartDate") = installStartDate

            ' A row that breaks a table constraint, such as a repeated key, makes Rows.Add
            ' throw and the method return False without adding it. The lock keeps readers of the
            ' table and its views out while the row goes in.
            SyncLock (SyncLock_LOCK)
                dt.Rows.Add(newRow)
            End SyncLock
            ' Called outside the inner SyncLock because SaveToFile takes the lock itself. An
            ' exception while saving also ends in False.
            Return SaveToFile()
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Text columns are concatenated with an empty string, so a DBNull reads as an empty string. A
    ''' DBNull InstallStartDate becomes DateTime.MinValue.
    ''' </summary>
    Private Function GetUpdateFromRecord(ByVal r As DataRow) As DradaNiaUpdate
        Dim g As Guid = CType(r("GUID"), Guid)

        Dim bm As BitsManagerSvr = BitsManagerSvr.Instance()

        Dim updateName As String = r("UpdateName") & ""
        Dim programName As String = r("ProgramName") & ""
        Dim version As String = r("Version") & ""
        Dim installState As Byte = r("InstallState")
        Dim downloadPriority As Byte = r("DownloadPriority")
        Dim downloadState As Byte = r("DownloadState")
        Dim closeBeforeInstallAppTitleLike As String = r("CloseBeforeInstallAppTitleLike") & ""
        Dim closeBeforeInstallProcessName As String = r("CloseBeforeInstallProcessName") & ""
        Dim localFilePath As String = r("LocalFilePath") & ""
        Dim remoteFilePath As String = r("RemoteFilePath") & ""
        Dim installStartDate As DateTime = IIf(IsDBNull(r("InstallStartDate")), DateTime.MinValue, r("InstallStartDate"))

        Dim bj As BitsJob
        ' GetJobs() returns the job list cached when BitsManagerSvr was created or last refreshed
        ' with GetJobs(True), so a job started after that is not seen here.
        Dim bjs As BitsJobs = bm.GetJobs()
        ' When a cached BITS job has the row's GUID, the update is built from that job, and the
        ' stored DownloadState and DownloadPriority are not used. Otherwise the update gets the
        ' GUID, state and priority from the row.
        If bjs.ContainsKey(g) Then

            bj = bjs.Item(g)

            GetUpdateFromRecord = New DradaNiaUpdate(updateName, _
                                       programName, _
                                       installState, _
                                       version, _
                                       closeBeforeInstallAppTitleLike, _
                                       closeBeforeInstallProcessName, _
                                       localFilePath, _
                                       remoteFilePath, _
                                       bj, _
                                       installStartDate)
        Else

            GetUpdateFromRecord = New DradaNiaUpdate(updateName, _
                                       programName, _
                                       installState, _
                                       version, _
                                       closeBeforeInstallAppTitleLike, _
                                       closeBeforeInstallProcessName, _
                                       g, _
                                       localFilePath, _
                                       remoteFilePath, _
                                       downloadState, _
                                       downloadPriority, _
                                       installStartDate)
        End If

        bjs = Nothing
        bj = Nothing
        bm = Nothing
    End Function

    ''' <summary>
    ''' Sorted views created on first use and then kept. The Exists checks and the GetUpdatesBy
    ''' methods use them.
    ''' </summary>
    Private _dvUpdateName As DataView
    Private _dvProgramName As DataView

End Class
