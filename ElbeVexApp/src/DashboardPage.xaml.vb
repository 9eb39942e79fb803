' Shows backup jobs and the link status of the engine and cloud accounts on a WPF page, kept
' current by polling. A three-second DispatcherTimer and the constructor both call
' SyncWithServiceAsync. It fetches jobs over the pipe client and merges them into the shared
' MainWindow.Jobs collection, adding new jobs and dropping ones the service no longer reports. It
' then checks cloud tokens per provider to set the status rows. The _isSyncing flag stops polls
' from overlapping, and snapshot cleanup runs only after a job has moved from an active to a
' terminal state.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Threading
Imports ElbeVex.Core

Public Class DashboardPage
    Inherits Page

    ''' <summary>
    ''' GetJobsAsync returning Nothing is read as the engine being offline, not as an empty job
    ''' list.
    ''' </summary>
    Private ReadOnly _pipeClient As New BackupPipeClient()
    Private ReadOnly _cloudAccountRepository As New CloudAccountRepository()
    Private WithEvents _syncTimer As New DispatcherTimer()
    ''' <summary>
    ''' Guards against overlapping syncs: a tick that arrives while an earlier sync is still
    ''' awaiting returns at once. The flag is reset only in the Finally block of
    ''' SyncWithServiceAsync.
    ''' </summary>
    Private _isSyncing As Boolean = False

    Public Sub New()
        InitializeComponent()

        ' The check keeps a single converter entry under this key when the page is constructed.
        If Not Me.Resources.Contains("JobProviderIconConverter") Then Me.Resources.Add("JobProviderIconConverter", New JobProviderIconConverter())

        ' The list view shows the same collection that SyncWithServiceAsync edits in place, adds
        ' to and prunes.
        BackupJobsListView.ItemsSource = MainWindow.Jobs

        _syncTimer.Interval = TimeSpan.FromSeconds(3)
        ' The Async Sub lambda is not awaited by the timer, so a new tick can fire while the
        ' previous sync is still running; _isSyncing covers that case.
        AddHandler _syncTimer.Tick, Async Sub(s As Object, ev As EventArgs)
                                        Await SyncWithServiceAsync()
                                    End Sub
        _syncTimer.Start()

        ' Runs a first sync at once instead of leaving the page empty until the first tick three
        ' seconds later.
        RefreshData()
    End Sub

    ' =================================================================
    ' IPC & BROWSER STATUS REFRESH
    ' =================================================================
    Private Sub UpdateIpcStatus(isHealthy As Boolean)
        ' Invoke moves the brush and text changes onto the page's dispatcher thread.
        Me.Dispatcher.Invoke(Sub()
                                 If isHealthy Then
                                     Dim greenBrush = CType(Me.FindResource("BrandGreenBrush"), Brush)
                                     dotEngineStatus.Fill = greenBrush
                                     txtEngineStatusText.Text = "ONLINE"
                                     txtEngineStatusText.Foreground = greenBrush
                                 Else
                                     Dim orangeBrush = CType(Me.FindResource("BrandOrangeBrush"), Brush)
                                     dotEngineStatus.Fill = orangeBrush
                                     txtEngineStatusText.Text = "OFFLINE"
                                     txtEngineStatusText.Foreground = orangeBrush
                                 End If
                             End Sub)
    End Sub

    ''' <summary>
    ''' An engine outage takes priority over the connection flag. The call with isConnected False
    ''' and isEngineDown True shows "Unavailable" in orange with the icon visible, while "Not
    ''' Linked" hides the icon entirely.
    ''' </summary>
    Private Sub UpdateStatusRow(txt As TextBlock, icon As TextBlock, isConnected As Boolean, Optional isEngineDown As Boolean = False)
        If isEngineDown Then
            txt.Text = "Unavailable"
            txt.Foreground = CType(Me.FindResource("BrandOrangeBrush"), Brush)
            icon.Foreground = txt.Foreground
            icon.Text = ChrW(&HE783) ' Exclamation Triangle
            icon.Visibility = Visibility.Visible
        ElseIf isConnected Then
            txt.Text = "Connected"
            txt.Foreground = CType(Me.FindResource("BrandGreenBrush"), Brush)
            icon.Foreground = txt.Foreground
            icon.Text = ChrW(&HE73E) ' Checkmark
            icon.Visibility = Visibility.Visible
        Else
            txt.Text = "Not Linked"
            txt.Foreground = New SolidColorBrush(Color.FromRgb(&H44, &H44, &H44))
            icon.Visibility = Visibility.Collapsed
        End If
    End Sub

    ''' <summary>
    ''' Matches by case-sensitive substring, so "Uploading 40%" counts as active and "uploading"
    ''' does not. Null or empty gives False, and "Cancelling" is treated as still active.
    ''' </summary>
    Private Function IsActiveState(status As String) As Boolean
        If String.IsNullOrEmpty(status) Then Return False
        If status.Contains("Preparing") OrElse status.Contains("Uploading") OrElse status.Contains("Cancelling") OrElse status.Contains("Compressing") OrElse status.Contains("Staging") OrElse status.Contains("Snapshot") Then Return True
        If status.Contains("Running") Then Return True
        Return False
    End Function

    Private Function IsTerminalState(status As String) As Boolean
        ' Exact "Success" or "Cancelled", or any status starting with "Failed". If(status, "")
        ' keeps a Nothing status from throwing on StartsWith, while the equality tests already
        ' treat Nothing as an empty string.
        Return status = "Success" OrElse If(status, "").StartsWith("Failed") OrElse status = "Cancelled"
    End Function

    ' Stop the background timer when the page is unloaded
    Private Sub DashboardPage_Unloaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Unloaded
        ' Stops the polling once the page leaves the visual tree, so no further ticks touch its
        ' controls.
        _syncTimer.Stop()
    End Sub

    ''' <summary>
    ''' A provider counts as linked as soon as any one of its active accounts has a valid token. An
    ''' exception on one account is swallowed so the rest are still checked. Exit For skips the
    ''' remaining accounts once one validates.
    ''' </summary>
    Private Async Function SyncCloudStatusesAsync() As Task
        Try
            ' Fetch active accounts for both providers from our active repository
            Dim gdriveAccounts = _cloudAccountRepository.GetActiveAccountsByProvider(ProviderType.GoogleDrive)
            Dim onedriveAccounts = _cloudAccountRepository.GetActiveAccountsByProvider(ProviderType.OneDrive)

            Dim hasGdrive As Boolean = False
            Dim hasOnedrive As Boolean = False

            ' Verify GDrive tokens
            If gdriveAccounts IsNot Nothing Then
                For Each act In gdriveAccounts
                    Try
                        If Await GoogleAuthHelper.IsTokenValidAsync(act) Then
                            hasGdrive = True
                            Exit For
                        End If
                    Catch
                    End Try
                Next
            End If

            ' Verify OneDrive tokens
            If onedriveAccounts IsNot Nothing Then
                For Each act In onedriveAccounts
                    Try
                        If Await OneDriveOAuthHelper.IsTokenValidAsync(act) Then
                            hasOnedrive = True
                            Exit For
                        End If
                    Catch
                    End Try
                Next
            End If

            ' Both rows are written together on the UI thread after all token checks have
            ' finished.
            Me.Dispatcher.Invoke(Sub()
                                     UpdateStatusRow(txtGoogleStatus, iconGoogleCheck, hasGdrive)
                                     UpdateStatusRow(txtOneDriveStatus, iconOneDriveCheck, hasOnedrive)
                                 End Sub)
        Catch ex As Exception
            ' On an outer failure the rows keep whatever they showed before, and the error is only
            ' logged.
            Debug.WriteLine("Cloud Sync Error: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Async Sub lets the constructor start the first sync without awaiting it.
    ''' </summary>
    Private Async Sub RefreshData()
        Await SyncWithServiceAsync()
    End Sub

    ' =================================================================
    ' ELBEVEX ENGINE SYNC & IPC
    ' =================================================================

    Private Async Function SyncWithServiceAsync() As Task
        If _isSyncing Then Return
        _isSyncing = True

        Try
            ' If this returns Nothing, the early Return below still runs the Finally block, so
            ' _isSyncing is cleared. In that case the cloud rows are left untouched.
            Dim serviceJobs = Await _pipeClient.GetJobsAsync()
            If serviceJobs Is Nothing Then
                UpdateIpcStatus(False)
                Return
            End If

            ' Set inside the Invoke lambda. Invoke is synchronous, so the value can be read after
            ' it returns.
            Dim hasRunJustEnded As Boolean = False

            UpdateIpcStatus(True)

            ' Push data directly to the MainWindow master collection
            Me.Dispatcher.Invoke(Sub()
                                     For Each srvJob In serviceJobs
                                         Dim uiJob = MainWindow.Jobs.FirstOrDefault(Function(j) j.JobId = srvJob.JobId)

                                         If uiJob IsNot Nothing Then
                                             ' This has to be checked before uiJob.Status is
                                             ' overwritten below, because it compares the UI's
                                             ' previous status with the new one from the service.
                                             If IsActiveState(uiJob.Status) AndAlso IsTerminalState(srvJob.Status) Then
                                                 hasRunJustEnded = True
                                             End If

                                             Dim normalizedStatus = If(srvJob.Status, "")
                                             Dim loweredStatus = normalizedStatus.ToLowerInvariant()

                                             ' Lowercase stems catch variants such as "Preparing"
                                             ' or "preparation". When the service reports a
                                             ' running state, the status and progress already held
                                             ' by the UI job are not replaced.
                                             Dim hasServiceRunState =
                                                Not (srvJob.Status Is Nothing) AndAlso
                                                (loweredStatus.Contains("prepar") OrElse
                                                 loweredStatus.Contains("upload") OrElse
                                                 loweredStatus.Contains("compress") OrElse
                                                 loweredStatus.Contains("stag") OrElse
                                                 loweredStatus.Contains("snapshot") OrElse
                                                 loweredStatus.Contains("running"))

                                             Dim isDeferredLiveState =
                                                Not (srvJob.Status Is Nothing) AndAlso
                                                loweredStatus.Contains("deferred")

                                             ' Protects a UI-side "Backup could not start" failure
                                             ' at 0 progress from being hidden by the service's
                                             ' idle view. For example, a UI status of "Failed"
                                             ' with that error, facing a service status of "Idle",
                                             ' gives True, and the failure stays shown.
                                             Dim hasFatalEarlyFailure =
                                                String.Equals(uiJob.Status, "Failed", StringComparison.OrdinalIgnoreCase) AndAlso
                                                uiJob.ProgressValue = 0 AndAlso
                                                Not String.IsNullOrWhiteSpace(uiJob.LastErrorMessage) AndAlso
                                                uiJob.LastErrorMessage.StartsWith("Backup could not start", StringComparison.OrdinalIgnoreCase) AndAlso
                                                Not hasServiceRunState AndAlso
                                                (normalizedStatus = "Success" OrElse loweredStatus = "idle" OrElse loweredStatus.Contains("deferred"))

                                             ' Deferred jobs take the service status with progress
                                             ' and file count reset to 0, unless the early failure
                                             ' above must be kept.
                                             If isDeferredLiveState Then
                                                 If Not hasFatalEarlyFailure Then
                                                     uiJob.Status = srvJob.Status
                                                     uiJob.ProgressValue = 0
                                                     uiJob.FileCount = 0
                                                 End If
                                             ElseIf Not hasServiceRunState Then
                                                 If Not hasFatalEarlyFailure Then
                                                     uiJob.Status = srvJob.Status
                                                     uiJob.ProgressValue = srvJob.ProgressValue
                                                 End If
                                             End If
                                             ' Run time, schedule and provider are copied on every
                                             ' pass, whatever the state.
                                             uiJob.LastRunTime = srvJob.LastRunTime
                                             If Not isDeferredLiveState AndAlso Not hasFatalEarlyFailure Then uiJob.FileCount = srvJob.FileCount
                                             uiJob.NextScheduledRun = srvJob.NextScheduledRun
                                             uiJob.CloudProvider = srvJob.CloudProvider
                                             ' Called after the merge so the snapshot store sees
                                             ' the combined values, not the service's raw job.
                                             BackupProgressSnapshotStore.Instance.SyncFromJob(uiJob)
                                         Else
                                             BackupProgressSnapshotStore.Instance.SyncFromJob(srvJob)
                                             MainWindow.Jobs.Add(srvJob)
                                         End If
                                     Next

                                     ' Cleanup orphaned UI jobs that are no longer in the service database
                                     Dim serviceJobIds = serviceJobs.Select(Function(j) j.JobId).ToList()
                                     ' ToList materializes the orphans first, because removing
                                     ' from MainWindow.Jobs while enumerating it would throw.
                                     Dim orphanedJobs = MainWindow.Jobs.Where(Function(j) Not serviceJobIds.Contains(j.JobId)).ToList()

                                     For Each orphan In orphanedJobs
                                         MainWindow.Jobs.Remove(orphan)
                                     Next

                                     ' Force the UI to refresh the job list
                                     BackupJobsListView.Items.Refresh()
                                 End Sub)

            ' Token validation runs only after a successful job fetch, on every poll.
            Await SyncCloudStatusesAsync()

            If hasRunJustEnded Then
                ' Runs on a worker thread to keep the dispatcher free. It happens only when at
                ' least one job went from active to terminal in this pass.
                Await Task.Run(Sub() VssBackup.CleanupSnapshots())
            End If

        Catch ex As Exception
            ' Any exception marks the engine offline and both cloud rows as Unavailable, rather
            ' than Not Linked.
            UpdateIpcStatus(False)
            Me.Dispatcher.Invoke(Sub()
                                     UpdateStatusRow(txtGoogleStatus, iconGoogleCheck, False, isEngineDown:=True)
                                     UpdateStatusRow(txtOneDriveStatus, iconOneDriveCheck, False, isEngineDown:=True)
                                 End Sub)
            Debug.WriteLine("Backup Engine Sync Error: " & ex.Message)
        Finally
            _isSyncing = False
        End Try
    End Function

End Class
