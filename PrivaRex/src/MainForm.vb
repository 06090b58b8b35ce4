' Shows a status window that lists update statuses from UpdateManager and switches between
' monitoring, installing and restart-required states. Each public entry point first checks
' InvokeRequired and, if needed, re-calls itself on the UI thread through its matching delegate,
' so control access happens on that thread. A two-second timer drives polling: each tick stops the
' timer, rebuilds the list, then lets CheckInstallState decide whether polling resumes. Form
' visibility also switches the timer, except during a tick, when _handlingTimerTick keeps
' VisibleChanged from interfering.
Imports ValreTro

Public Class MainForm
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _Canceled = False
        ' The timer starts disabled; it only runs once CheckInstallState, RefreshUpdateStatuses or
        ' a visibility change enables it, then ticks every 2000 ms.
        _timer = New Timer
        _timer.Interval = 2000
    End Sub

    ''' <summary>
    ''' Each delegate matches the signature of the method that re-invokes itself through it, so a
    ''' signature change must be made in both places.
    ''' </summary>
    Delegate Sub SafeShowDelegate()
    Delegate Sub SafeHideDelegate()
    Delegate Sub RefreshUpdateStatusesDelegate()
    Delegate Sub DisableInstallButtonDelegate()
    Delegate Sub EnableInstallButtonDelegate()
    Delegate Sub ShowUpdateStatusDelegate(ByVal programName As String, ByVal updateName As String, ByVal version As String, ByVal status As String)
    Delegate Sub CheckInstallStateDelegate()
    Delegate Sub SafeMoveToUpperRightDelegate()

    Private _Canceled As Boolean
    Public ReadOnly Property Canceled As Boolean
        Get
            Return _Canceled
        End Get
    End Property
    Private _installing As Boolean
    Private WithEvents _timer As Timer
    ''' <summary>
    ''' Recomputed on every refresh; it ends True only if at least one listed update qualifies for
    ''' installation.
    ''' </summary>
    Private _tmpShowInstallButton As Boolean

    Private ReadOnly _RefreshLock As New Object
    Private ReadOnly _ShowUpdatesLock As New Object
    Private ReadOnly _CheckInstallStateLock As New Object

    Private _refreshing As Boolean
    Private _handlingTimerTick As Boolean

#Region "Safe Show/Hide"

    Public Sub SafeShow()
        If Me.InvokeRequired Then
            Dim d As New SafeShowDelegate(AddressOf Me.SafeShow)
            Me.Invoke(d)
        Else
            ' Refreshing and applying the install state before making the form visible means the
            ' first paint already shows current statuses and buttons.
            RefreshUpdateStatuses()
            CheckInstallState()
            SafeMoveToUpperRight()
            Me.Visible = True
            Me.Refresh()
        End If
    End Sub

    Public Sub SafeHide()
        If Me.InvokeRequired Then
            Dim d As New SafeHideDelegate(AddressOf Me.SafeHide)
            Me.Invoke(d)
        Else
            Me.Hide()
        End If
    End Sub

#End Region

    Private Sub hideButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles hideButton.Click
        ' Polling stops while the window is hidden by the user.
        _timer.Enabled = False
        Me.Hide()
    End Sub

    Private Sub cancelButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cancelButton.Click
        ' DefaultButton2 makes No the default, so pressing Enter does not cancel installation.
        If MsgBox("Are you sure you want to cancel update installation(s)?", MsgBoxStyle.DefaultButton2 Or MsgBoxStyle.YesNo, "Confirm Cancel") = MsgBoxResult.Yes Then
            ' Hiding the button stops a second cancel request; callers can read the outcome
            ' through the Canceled property.
            Me.cancelButton.Visible = False
            Me.statusLabel.Text = "Canceling..."
            Me._Canceled = True
            UpdateManager.CancelInstallation()
        End If
    End Sub

#Region "Disable/Enable Buttons"

    Public Sub DisableInstallButton()
        If Me.InvokeRequired Then
            Dim d As New DisableInstallButtonDelegate(AddressOf Me.DisableInstallButton)
            Me.Invoke(d)
        Else
            Me.installButton.Enabled = False
        End If
    End Sub

    Public Sub EnableInstallButton()
        If Me.InvokeRequired Then
            Dim d As New EnableInstallButtonDelegate(AddressOf Me.EnableInstallButton)
            Me.Invoke(d)
        Else
            Me.installButton.Enabled = True
        End If
    End Sub

#End Region

    Public Sub CheckInstallState()
        If Me.InvokeRequired Then
            Dim d As New CheckInstallStateDelegate(AddressOf Me.CheckInstallState)
            Me.Invoke(d)
        Else
            ' The three branches below are exclusive: installing, restart required, or monitoring.
            ' Only the monitoring branch turns polling back on, so after a tick the timer stays
            ' off while installing or awaiting restart.
            SyncLock _CheckInstallStateLock
                Try
                    If UpdateManager.Installing Then
                        _timer.Enabled = False
                        _installing = True
                        Me.installButton.Visible = False
                        Me.cancelButton.Visible = True
                        Me.statusLabel.Text = "Installing..."
                    Else
                        If restartRequired Then
                            _timer.Enabled = False
                            _installing = False
                            Me.cancelButton.Visible = False
                            Me.statusLabel.Text = "Computer restart is required."
                            Me.restartButton.Visible = True
                        Else
                            _installing = False
                            Me.cancelButton.Visible = False
                            Me.statusLabel.Text = "Monitoring..."
                            _timer.Enabled = True
                        End If
                    End If
                Catch ex As Exception
                    ' Errors are logged, not rethrown; the timer keeps whatever state it had when
                    ' the failing step ran.
                    WriteToEventLog("Error checking install state: " & ex.Message, "PrivaRex.exe", EventLogEntryType.Error, "ValreTro")
                End Try
            End SyncLock
        End If
    End Sub

    Private Sub _timer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles _timer.Tick
        ' While this flag is set, MainForm_VisibleChanged leaves the timer alone, so the tick
        ' alone decides whether polling continues.
        _handlingTimerTick = True
        ' Stopping the timer first keeps ticks from stacking while the refresh runs. For example,
        ' while installing, RefreshUpdateStatuses enables it because the form is visible, then
        ' CheckInstallState disables it again.
        _timer.Enabled = False
        RefreshUpdateStatuses()
        CheckInstallState()
        _handlingTimerTick = False
    End Sub

    Public Sub RefreshUpdateStatuses()
        If Me.InvokeRequired Then
            Dim d As New RefreshUpdateStatusesDelegate(AddressOf Me.RefreshUpdateStatuses)
            Me.Invoke(d)
        Else
            SyncLock _RefreshLock
                ' SyncLock lets the thread that holds the lock enter again, so this flag is what
                ' stops a nested refresh on the UI thread.
                If Not _refreshing Then
                    _refreshing = True
                    Try
                        Dim statuses As List(Of DradaNiaUpdateStatus) = UpdateManager.GetUpdateStatuses
                        ' The list is cleared and rebuilt, so rows for updates no longer reported
                        ' disappear. An empty status list leaves the list blank and the install
                        ' button hidden.
                        ListView1.Items.Clear()
                        _tmpShowInstallButton = False
                        For Each s As DradaNiaUpdateStatus In statuses
                            If s.Status = "Downloaded" Then
                                ' The install button qualifies only for a Downloaded update, when
                                ' no install is running and readyToInstall is not empty.
                                If Not _installing Then
                                    If readyToInstall.Count > 0 Then
                                        _tmpShowInstallButton = True
                                    End If
                                End If
                            End If
                            ShowUpdateStatus(s.ProgramName, s.UpdateName, s.Version, s.Status)
                        Next
                        ' This overrides any visibility ShowUpdateStatus set along the way, giving
                        ' the final answer for the whole list.
                        Me.installButton.Visible = _tmpShowInstallButton
                        _timer.Enabled = Me.Visible
                    Catch ex As Exception
                        WriteToEventLog("Error refreshing update statuses: " & ex.Message, "PrivaRex.exe", EventLogEntryType.Error, "ValreTro")
                    End Try
                    ' Reset outside the Try so a logged failure does not block later refreshes.
                    _refreshing = False
                End If
            End SyncLock
        End If
    End Sub

    Public Sub ShowUpdateStatus(ByVal programName As String, ByVal updateName As String, ByVal version As String, ByVal status As String)
        If Me.InvokeRequired Then
            Dim d As New ShowUpdateStatusDelegate(AddressOf Me.ShowUpdateStatus)
            Me.Invoke(d, New Object() {programName, updateName, version, status})
        Else
            SyncLock _ShowUpdatesLock
                Try
                    Dim i As ListViewItem
                    Dim si As ListViewItem.ListViewSubItem
                    ' Rows are keyed as program~update~version; for example "App~Patch~2.1"
                    ' identifies one row. A repeated key only updates the existing row's status.
                    If ListView1.Items.ContainsKey(programName & "~" & updateName & "~" & version) Then
                        i = ListView1.Items.Item(programName & "~" & updateName & "~" & version)
                        ' Sub-item 0 holds the program name, 1 the update name, 2 the version, so
                        ' index 3 is the status column.
                        si = i.SubItems.Item(3)
                        si.Text = status
                    Else
                        i = ListView1.Items.Add(programName & "~" & updateName & "~" & version, programName, "")
                        si = i.SubItems.Add(updateName)
                        si = i.SubItems.Add(version)
                        si = i.SubItems.Add(status)
                    End If
                    ' This can only show the button, never hide it; hiding is left to
                    ' RefreshUpdateStatuses.
                    If status = "Downloaded" Then
                        If Not _installing Then
                            If readyToInstall.Count > 0 Then
                                Me.installButton.Visible = True
                            End If
                        End If
                    End If
                Catch ex As Exception
                    WriteToEventLog("Error showing update status: " & ex.Message, "PrivaRex.exe", EventLogEntryType.Error, "ValreTro")
                End Try
            End SyncLock
        End If
    End Sub

    Private Sub MainForm_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.VisibleChanged
        If Not _handlingTimerTick Then
            ' Ties polling to visibility, so hiding stops it and showing starts it.
            _timer.Enabled = Me.Visible
        End If
    End Sub

    Private Sub installButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles installButton.Click
        Try
            ' A failed move is logged and installation still goes ahead.
            MoveToUpperRight(True)
        Catch ex As Exception
            WriteToEventLog("Error moving window: " & ex.Message, "PrivaRex.exe", EventLogEntryType.Error, "ValreTro")
        End Try
        InstallUpdates()
    End Sub

    Private Sub restartButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles restartButton.Click
        RestartComputer()
    End Sub

    Private Sub ForceControlCreation(ByVal ctl As IWin32Window)
        ' Reading Handle makes Windows Forms create the control's native window if it does not
        ' exist yet; the value is discarded.
        Dim Dummy As IntPtr = ctl.Handle
    End Sub

    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles Me.Load
        Try
            ' Creating the list's handle during Load means it exists before any statuses are
            ' added.
            ForceControlCreation(ListView1)
        Catch ex As Exception
            WriteToEventLog("Error loading: " & ex.Message, "PrivaRex.exe", EventLogEntryType.Error, "ValreTro")
        End Try
    End Sub

#Region "Move Window"

    Public Sub SafeMoveToUpperRight()
        If Me.InvokeRequired Then
            Dim d As New SafeMoveToUpperRightDelegate(AddressOf Me.SafeMoveToUpperRight)
            Me.Invoke(d)
        Else
            Try
                MoveToUpperRight(True)
            Catch ex As Exception
                WriteToEventLog("Error moving main form: " & ex.Message, "PrivaRex.exe", EventLogEntryType.Error, "ValreTro")
            End Try
        End If
    End Sub

    Private Sub MoveToUpperRight(Optional ByVal slow As Boolean = False)
        ' Places the form flush with the right edge of the primary screen's working area. For
        ' example, a 1920-wide working area and a 400-wide form give the location (1520, 30).
        Dim x As Integer = Screen.PrimaryScreen.WorkingArea.Width - Me.Width
        Dim y As Integer = 30
        Me.Location = New Point(x, y)
    End Sub

#End Region

End Class
