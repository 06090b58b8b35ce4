Imports SharpBits.Base
Imports System.ComponentModel


<Serializable()> _
Partial Public Class DradaNiaUpdate

    ''' <summary>
    ''' Install lifecycle of one update, stored as a Byte in the update row. Values run from 0 in
    ''' declaration order, so NOT_READY is 0 and CANCELED is 5.
    ''' </summary>
    Public Enum INSTALL_STATE As Byte
        INSTALL_STATE_NOT_READY
        INSTALL_STATE_READY
        INSTALL_STATE_STARTED
        INSTALL_STATE_INSTALLED
        INSTALL_STATE_ERROR
        INSTALL_STATE_CANCELED
    End Enum

    ''' <summary>
    ''' Values 0 to 8 follow the BITS job state numbering. COMPLETED (9) is set only by
    ''' CompleteDownload, after the BITS job has been completed.
    ''' </summary>
    Public Enum DOWNLOAD_STATE As Byte
        DL_STATE_QUEUED = 0
        DL_STATE_CONNECTING = 1
        DL_STATE_TRANSFERRING = 2
        DL_STATE_SUSPENDED = 3
        DL_STATE_ERROR = 4
        DL_STATE_TRANSIENT_ERROR = 5
        DL_STATE_TRANSFERRED = 6
        DL_STATE_ACKNOWLEDGED = 7
        DL_STATE_CANCELLED = 8
        DL_STATE_COMPLETED = 9
    End Enum

    ''' <summary>
    ''' Numbers follow the BITS priority numbering, so NORMAL (2) ranks above LOW (3) even though
    ''' LOW is declared first.
    ''' </summary>
    Public Enum DOWNLOAD_PRIORITY As Byte
        DL_PRIORITY_FOREGROUND = 0
        DL_PRIORITY_HIGH = 1
        DL_PRIORITY_LOW = 3
        DL_PRIORITY_NORMAL = 2
    End Enum

    Private _ID As Guid
    Private _UpdateName As String
    Private _ProgramName As String
    Private _LocalFilePath As String
    Private _RemoteFilePath As String
    Private _Version As String
    Private _InstallState As INSTALL_STATE
    Private _CloseBeforeInstallAppTitleLike As String
    Private _CloseBeforeInstallProcessName As String

    Private _DownloadState As DOWNLOAD_STATE
    Private _DownloadPriority As DOWNLOAD_PRIORITY
    ''' <summary>
    ''' When Nothing, CompleteDownload does nothing and DownloadPercentage reports 0 unless the
    ''' stored state is finished. IsStillValid then judges the record by its stored download state
    ''' alone.
    ''' </summary>
    Private _Job As BitsJob

    ''' <summary>
    ''' Set only by Install when the installer returns 99. Save does not write it, so it lives only
    ''' in this instance.
    ''' </summary>
    Private _restartRequired As Boolean

    Private _InstallStartDate As Date

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Only copies the values into fields and does not touch the stored table. The first Save adds
    ''' the row, because GetRow finds nothing for this ID yet.
    ''' </summary>
    Friend Sub New(ByVal updateName As String, ByVal programName As String, ByVal installState As INSTALL_STATE, ByVal version As String, ByVal closeBeforeInstallAppTitleLike As String, ByVal closeBeforeInstallProcessName As String, ByVal id As Guid, ByVal localFilePath As String, ByVal remoteFilePath As String, ByVal downloadState As DOWNLOAD_STATE, ByVal downloadPriority As DOWNLOAD_PRIORITY, ByVal installStartDate As Date)

        _UpdateName = updateName
        _ProgramName = programName
        _InstallState = installState
        _Version = version
        _CloseBeforeInstallAppTitleLike = closeBeforeInstallAppTitleLike
        _CloseBeforeInstallProcessName = closeBeforeInstallProcessName
        _ID = id

        _LocalFilePath = localFilePath
        _RemoteFilePath = remoteFilePath

        _DownloadState = downloadState
        _DownloadPriority = downloadPriority

        _InstallStartDate = installStartDate

    End Sub

    Public ReadOnly Property RestartRequired() As Boolean
        Get
            Return _restartRequired
        End Get
    End Property

    Public ReadOnly Property ID() As Guid
        Get
            Return _ID
        End Get
    End Property
    Public ReadOnly Property IDString() As String
        Get
            Return _ID.ToString
        End Get
    End Property

    ' Completes a download (changes the state to "Completed" so the install can happen)

    Public Sub CompleteDownload()

        ' With no BITS job there is nothing to complete, so the states stay as they are and
        ' nothing is saved.
        If Not _Job Is Nothing Then
            Dim changed As Boolean
            Try
                _Job.Complete()
                ' Both states move together so the record becomes installable: download Completed
                ' and install Ready.
                _DownloadState = DOWNLOAD_STATE.DL_STATE_COMPLETED
                _InstallState = INSTALL_STATE.INSTALL_STATE_READY
                changed = True
            Catch oEx As Exception
                Throw New Exception("Error completing BITS job: " & oEx.Message, oEx)
            End Try
            If changed Then
                ' A failed save is reported as an exception, not a return value. The BITS job has
                ' already been completed by then, so the stored row may lag behind it.
                If Not Save() Then
                    Throw New Exception("Unable to save update record.")
                End If
            End If
        End If
    End Sub

    ' Cancels an ongoing download

    Public Sub CancelDownload()
        Dim changed As Boolean
        Try
            ' A completed download is left untouched and nothing is saved. In every other state
            ' the record is marked Cancelled, even when there is no BITS job to cancel.
            If DownloadState <> DOWNLOAD_STATE.DL_STATE_COMPLETED Then
                If Not _Job Is Nothing Then
                    _Job.Cancel()
                End If
                _DownloadState = DOWNLOAD_STATE.DL_STATE_CANCELLED
                changed = True
            End If
        Catch oEx As Exception
            Throw New Exception("Error canceling BITS job: " & oEx.Message)
        End Try
        If changed Then
            If Not Save() Then
                Throw New Exception("Unable to save update record.")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs only when no other install holds the manager's CurrentInstallID. If one does, the call
    ''' returns without changing or saving anything.
    ''' </summary>
    Friend Sub Install()
        Dim mgr As DradaNiaUpdates = Nothing
        Dim Updated As Boolean = False
        Dim locked As Boolean = False
        Dim returnVal As Integer = 0
        Dim updateAppIniFile As String = ""
        Dim updateAppVersionIniSection As String = ""
        Dim updateAppVersionIniKey As String = ""
        Try
            mgr = DradaNiaUpdates.Instance
            ' CurrentInstallID works as a single-install lock shared through the manager instance.
            ' The locked flag records that this call took it, so the Catch releases only a lock
            ' this call owns.
            If mgr.CurrentInstallID = Guid.Empty Then
                mgr.CurrentInstallID = _ID
                locked = True
                ' The port comes from the VB registry settings for the installer and defaults to
                ' "65535" when the setting is absent.
                Dim tcpPort As String = GetSetting("DradaNiaUpdateInstaller", "Settings", "TCP Port", "65535")
                ' Activator.GetObject only builds a .NET Remoting proxy for the TCP endpoint on
                ' localhost. A server that is not listening shows up at the first Install call,
                ' which the Catch turns into the Error state.
                Dim installer As DradaNiaUpdateInstallerInterfaces.IDradaNiaUpdateInstaller = CType(Activator.GetObject(GetType(DradaNiaUpdateInstallerInterfaces.IDradaNiaUpdateInstaller), "tcp://localhost:" & tcpPort & "/DradaNiaUpdateInstaller"), DradaNiaUpdateInstallerInterfaces.IDradaNiaUpdateInstaller)
                ' The Started state and start time are saved before the installer runs, so the
                ' record shows an install in progress while the remote call blocks. The Save
                ' result is not checked here.
                _InstallState = INSTALL_STATE.INSTALL_STATE_STARTED
                _InstallStartDate = Now
                Save()

                ' Only an exact name match takes the INI path. For example, with ProgramName "Foo"
                ' the UpdateName must be "Program Update - Foo".
                If _UpdateName = "Program Update - " & _ProgramName Then
                    GetUpdateAppIniSettingNames(updateAppIniFile, updateAppVersionIniSection, updateAppVersionIniKey)
                    ' All three INI names must be non-empty to pass version details to the
                    ' installer. Otherwise the three-argument overload is used, as for any other
                    ' update.
                    If updateAppIniFile.Length > 0 AndAlso updateAppVersionIniSection.Length > 0 AndAlso updateAppVersionIniKey.Length > 0 Then
                        returnVal = installer.Install(_LocalFilePath, _CloseBeforeInstallProcessName, _CloseBeforeInstallAppTitleLike, updateAppIniFile, updateAppVersionIniSection, updateAppVersionIniKey, _Version)
                    Else
                        returnVal = installer.Install(_LocalFilePath, _CloseBeforeInstallProcessName, _CloseBeforeInstallAppTitleLike)
                    End If
                Else
                    returnVal = installer.Install(_LocalFilePath, _CloseBeforeInstallProcessName, _CloseBeforeInstallAppTitleLike)
                End If
                ' Maps installer return codes: 0 means installed, 2 or 5 canceled, and 99
                ' installed with a restart needed. Any other code becomes Error.
                Select Case returnVal
                    Case 0
                        _InstallState = INSTALL_STATE.INSTALL_STATE_INSTALLED
                    Case 2, 5
                        _InstallState = INSTALL_STATE.INSTALL_STATE_CANCELED
                    Case 99
                        _restartRequired = True
                        _InstallState = INSTALL_STATE.INSTALL_STATE_INSTALLED
                    Case Else
                        _InstallState = INSTALL_STATE.INSTALL_STATE_ERROR
                End Select

                Updated = Save()

                ' The lock is released only after the final state has been saved.
                mgr.CurrentInstallID = Guid.Empty

            End If
        Catch ex As Exception
            ' Any failure, including the remote call or INI parsing, leaves the record in Error.
            ' The lock is released, and the thrown message tells whether that Error state was
            ' saved.
            _InstallState = INSTALL_STATE.INSTALL_STATE_ERROR
            Updated = Save()
            If locked Then
                If mgr Is Nothing Then
                    mgr = DradaNiaUpdates.Instance
                End If
                mgr.CurrentInstallID = Guid.Empty
            End If
            If Updated Then
                Throw New Exception("Error installing update: " & ex.Message)
            Else
                Throw New Exception("Error installing update (includes unsaved changes): " & ex.Message)
            End If

        End Try
    End Sub

    Public ReadOnly Property DownloadPercentage() As Single
        Get
            ' Finished states report 100 without consulting the job.
            If _DownloadState = DOWNLOAD_STATE.DL_STATE_ACKNOWLEDGED Or _DownloadState = DOWNLOAD_STATE.DL_STATE_COMPLETED Or _DownloadState = DOWNLOAD_STATE.DL_STATE_TRANSFERRED Then
                Return 100
            Else
                If Not _Job Is Nothing Then
                    Dim jp As JobProgress = _Job.Progress
                    ' The counts are converted to Double so the division is not integral. For
                    ' example, 512 of 2048 bytes gives 100 * 512 / 2048 = 25.
                    Dim bytesTransferred As Double = jp.BytesTransferred
                    Dim bytesTotal As Double = jp.BytesTotal
                    ' A zero total reports 0 instead of dividing by zero.
                    If bytesTotal = 0 Then
                        Return 0
                    Else
                        Return 100 * bytesTransferred / bytesTotal
                    End If
                Else
                    Return 0
                End If
            End If
        End Get
    End Property

    ''' <summary>
    ''' The getter rereads the stored row and overwrites the cached field, so it reflects changes
    ''' saved through other instances for the same ID. It expects that row to exist.
    ''' </summary>
    Public Property InstallState() As INSTALL_STATE
        Get
            Dim data As System.Data.DataRow
            Dim updates As DradaNiaUpdates = DradaNiaUpdates.Instance
            data = updates.GetRow(Me._ID)
            _InstallState = CType(data.Item("InstallState"), INSTALL_STATE)
            Return _InstallState
        End Get
        Friend Set(ByVal value As INSTALL_STATE)
            Dim Updated As Boolean = False
            Dim valueChanged As Boolean = False
            ' Saves only on an actual change. Assigning Started again still refreshes the start
            ' time in memory, but that time is not saved.
            If value <> _InstallState Then
                valueChanged = True
            End If
            _InstallState = value
            If value = INSTALL_STATE.INSTALL_STATE_STARTED Then
                _InstallStartDate = Now
            End If
            If valueChanged Then
                Updated = Save()
                If Not Updated Then
                    Throw New Exception("Unable to save update record.")
                End If
            End If
        End Set
    End Property

    Public ReadOnly Property CloseBeforeInstallAppTitleLike() As String
        Get
            Return _CloseBeforeInstallAppTitleLike
        End Get
    End Property

    Public ReadOnly Property CloseBeforeInstallProcessName() As String
        Get
            Return _CloseBeforeInstallProcessName
        End Get
    End Property

    Public ReadOnly Property Version() As String
        Get
            Return _Version
        End Get
    End Property

    Public ReadOnly Property LocalFilePath() As String
        Get
            Return _LocalFilePath
        End Get
    End Property

    Public ReadOnly Property RemoteFilePath() As String
        Get
            Return _RemoteFilePath
        End Get
    End Property

    Public ReadOnly Property UpdateName() As String
        Get
            Return _UpdateName
        End Get
    End Property

    Public ReadOnly Property ProgramName() As String
        Get
            Return _ProgramName
        End Get
    End Property

    Public ReadOnly Property InstallStartDate() As Date
        Get
            Return _InstallStartDate
        End Get
    End Property

    ''' <summary>
    ''' Marks the row deleted and writes the whole table through the manager. Returns False when no
    ''' row exists for this ID or when deleting or writing fails.
    ''' </summary>
    Friend Function Delete() As Boolean
        Dim r As System.Data.DataRow
        Dim mgr As DradaNiaUpdates = DradaNiaUpdates.Instance
        r = mgr.GetRow(Me._ID)
        If Not r Is Nothing Then
            Try
                r.Delete()
                Return mgr.SaveToFile
            Catch
                Return False
            End Try
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' For an existing row, only priority, both states and the start date are written, because the
    ''' other columns are fixed when the row is added. A new row is added with the enums stored as
    ''' Bytes.
    ''' </summary>
    Friend Function Save() As Boolean
        Dim r As System.Data.DataRow
        Dim mgr As DradaNiaUpdates = DradaNiaUpdates.Instance
        r = mgr.GetRow(Me._ID)
        If Not r Is Nothing Then
            Try
                r.Item("DownloadPriority") = _DownloadPriority
                r.Item("DownloadState") = _DownloadState
                r.Item("InstallState") = _InstallState
                r.Item("InstallStartDate") = _InstallStartDate
                Return mgr.SaveToFile
            Catch
                Return False
            End Try
        Else
            Return mgr.AddRow(_ID, _UpdateName, _ProgramName, CType(_InstallState, Byte), _Version, _CloseBeforeInstallAppTitleLike, _CloseBeforeInstallProcessName, _LocalFilePath, _RemoteFilePath, CType(_DownloadPriority, Byte), CType(_DownloadState, Byte), _InstallStartDate)
        End If
    End Function

    ''' <summary>
    ''' Reads the UpdateApps section: AppCount, then AppName1 to AppNameN. For example, with
    ''' AppCount 2 and AppName2 equal to ProgramName, the outputs come from IniFile2,
    ''' VersionIniSection2 and VersionIniKey2.
    ''' </summary>
    Private Sub GetUpdateAppIniSettingNames(ByRef updateAppIniFile As String, ByRef updateAppVersionIniSection As String, ByRef updateAppVersionIniKey As String)
        Dim iniSettings As New DradaNiaIniSettings
        Dim tmpIniFile As String
        Dim iniAppCount As String = iniSettings.Item("UpdateApps", "AppCount")
        Dim iniFileAppCount As Integer
        Dim i As Integer
        Dim tmpAppName As String

        If iniAppCount.Length > 0 Then
            ' CInt throws on a non-numeric count. Inside Install that failure is caught and puts
            ' the record into Error.
            iniFileAppCount = CInt(iniAppCount)
            For i = 1 To iniFileAppCount
                tmpAppName = iniSettings.Item("UpdateApps", "AppName" & i.ToString)
                ' A later matching entry overwrites an earlier one. With no match, the caller's
                ' empty strings stay empty, so Install falls back to the three-argument call.
                If tmpAppName = _ProgramName Then
                    tmpIniFile = iniSettings.Item("UpdateApps", "IniFile" & i.ToString)
                    updateAppIniFile = modMisc.ReplaceVariablesInPath(tmpIniFile)
                    updateAppVersionIniSection = iniSettings.Item("UpdateApps", "VersionIniSection" & i.ToString)
                    updateAppVersionIniKey = iniSettings.Item("UpdateApps", "VersionIniKey" & i.ToString)
                End If
            Next
        End If
    End Sub

    Public Function IsStillValid() As Boolean
        ' Updates that are still in the BITS queue are still valid; no need to do any more checks
        If Not _Job Is Nothing Then
            Return True
        Else
            ' With no BITS job, a record that still claims to be queued or in transfer has nothing
            ' behind it and is invalid. Error, cancelled, transferred and completed states remain
            ' valid.
            Select Case Me.DownloadState
                Case DOWNLOAD_STATE.DL_STATE_QUEUED,
                    DOWNLOAD_STATE.DL_STATE_CONNECTING,
                    DOWNLOAD_STATE.DL_STATE_TRANSFERRING,
                    DOWNLOAD_STATE.DL_STATE_SUSPENDED
                    Return False
            End Select
            Return True
        End If
    End Function

End Class
