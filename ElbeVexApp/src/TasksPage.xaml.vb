' Shows backup jobs from the shared MainWindow.Jobs collection and keeps them in step with a
' backup service reached through BackupPipeClient. On load the page syncs once and then starts a
' three-second timer. Each tick runs SyncWithServiceAsync unless a sync is already in flight or a
' user action happened in the last five seconds, and the timer stops when the page unloads. Button
' handlers open the job wizard, start jobs or delete them through the pipe, then resync. A manual
' run first checks the linked cloud account; if that check fails, the error goes into the job's
' live log and a progress window, and the service is never contacted.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports ElbeVex.Core

Partial Public Class TasksPage
    Inherits Page


    ''' <summary>
    ''' One pipe client serves every handler and the sync for the life of the page.
    ''' </summary>
    Private ReadOnly _pipeClient As New BackupPipeClient()
    ''' <summary>
    ''' Used only to look up the linked account when a manual run is validated.
    ''' </summary>
    Private ReadOnly _cloudAccountRepository As New CloudAccountRepository()
    Private WithEvents _refreshTimer As New DispatcherTimer()
    ''' <summary>
    ''' Set and cleared only by SyncWithServiceAsync; while true, further sync calls from the timer
    ''' or from buttons return at once.
    ''' </summary>
    Private _isSyncing As Boolean = False
    ''' <summary>
    ''' Starts at MinValue so the first timer tick passes the five-second check. Each user action
    ''' sets it before its own sync, so timer ticks pause for five seconds afterwards.
    ''' </summary>
    Private _lastManualActionTime As DateTime = DateTime.MinValue

    Public Sub New()
        InitializeComponent()
        ' Poll every 3 seconds to give the Named Pipe host time to initialize
        _refreshTimer.Interval = TimeSpan.FromSeconds(3)
        ' The handler is attached here rather than with Handles; the timer itself only starts in
        ' TasksPage_Loaded.
        AddHandler _refreshTimer.Tick, AddressOf OnTimerTick
    End Sub

    Private Sub TasksPage_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        ' Loaded starts the timer again, so polling resumes when the page is shown again.
        _refreshTimer.Stop()
    End Sub

    ''' <summary>
    ''' Resets the counters and marks the job Failed. It then writes the message into LiveLog as a
    ''' divider, an ERROR header, another divider, one entry per non-blank line, and a closing
    ''' divider. A two-line validation message therefore gives six log entries.
    ''' </summary>
    Private Sub PrepareManualRunFailureState(
            ByVal job As BackupJob,
            ByVal errorMessage As String)

        If job Is Nothing Then Return

        job.LiveLog.Clear()
        job.ProgressValue = 0
        job.FileCount = 0
        job.TotalBytes = 0
        job.SourceBytes = 0
        job.LastErrorMessage = errorMessage
        job.Status = "Failed"

        job.LiveLog.Add("--------------------------------------------------")
        job.LiveLog.Add("ERROR")
        job.LiveLog.Add("--------------------------------------------------")

        ' Splits only on Environment.NewLine, which is the separator the validation messages are
        ' built with.
        For Each line In errorMessage.Split(
                New String() {Environment.NewLine},
                StringSplitOptions.None)

            If Not String.IsNullOrWhiteSpace(line) Then
                job.LiveLog.Add(line)
            End If
        Next

        job.LiveLog.Add("--------------------------------------------------")
    End Sub

    ''' <summary>
    ''' Used only to word the validation messages; any provider not listed here becomes the generic
    ''' "cloud storage".
    ''' </summary>
    Private Function GetProviderDisplayName(ByVal provider As ProviderType) As String

        Select Case provider

            Case ProviderType.GoogleDrive
                Return "Google Drive"

            Case ProviderType.OneDrive
                Return "Microsoft OneDrive"

            Case Else
                Return "cloud storage"

        End Select

    End Function

    ''' <summary>
    ''' The checks run in order, so terminal states win over the active substrings. "Failed during
    ''' upload" returns False even though it contains "upload". "Cancelled" returns False, while
    ''' "Cancelling..." matches "cancell" and returns True.
    ''' </summary>
    Private Function IsActiveExecutionStatus(status As String) As Boolean
        If String.IsNullOrWhiteSpace(status) Then Return False

        ' Trimming and lower-casing make every comparison case-insensitive; " Running... " becomes
        ' "running...".
        Dim loweredStatus = status.Trim().ToLowerInvariant()

        ' TERMINAL STATES: Only these allow a job to be "Unlocked" for another manual run.
        If loweredStatus = "success" OrElse loweredStatus = "cancelled" OrElse loweredStatus.StartsWith("failed") Then Return False

        ' DEFERRED STATES: We consider deferred jobs "Inactive/Waiting" for manual purposes, 
        ' or at least not "Running". This allows the user to cancel a deferred run.
        If loweredStatus.Contains("deferred") OrElse loweredStatus.Contains("license") Then Return False

        ' IDLE / None
        If loweredStatus = "idle" OrElse loweredStatus = "vss error" Then Return False

        ' ACTIVE STATES
        If loweredStatus.Contains("running") OrElse loweredStatus.Contains("snapshot") OrElse
                loweredStatus.Contains("initializ") OrElse loweredStatus.Contains("prepar") OrElse
                loweredStatus.Contains("stag") OrElse loweredStatus.Contains("cancell") OrElse
                loweredStatus.Contains("compress") OrElse loweredStatus.Contains("upload") OrElse
                loweredStatus.Contains("retry") OrElse loweredStatus.Contains("copying") OrElse
                loweredStatus.Contains("local copy") Then Return True

        ' Any status not recognised above counts as inactive. That allows a manual run and lets
        ' the sync copy the service's status over it.
        Return False
    End Function

    Private Async Sub OnTimerTick(sender As Object, e As EventArgs)
        ' The five-second gate keeps polling from racing the sync that a button handler starts
        ' itself.
        If Not _isSyncing AndAlso (DateTime.Now - _lastManualActionTime).TotalSeconds >= 5 Then
            Await SyncWithServiceAsync()
        End If
    End Sub

    Public Async Sub NewJobButton_Click(sender As Object, e As RoutedEventArgs)
        Dim wizard As New BackupJobWizard() With {
            .Owner = Window.GetWindow(Me)
        }
        ' Only a wizard closed with a True result triggers a resync.
        If wizard.ShowDialog() = True Then
            _lastManualActionTime = DateTime.Now
            Await SyncWithServiceAsync()
        End If
    End Sub

    Public Async Sub EditButton_Click(sender As Object, e As RoutedEventArgs)
        Dim selectedJob = TryCast(JobsGrid.SelectedItem, BackupJob)
        If selectedJob Is Nothing Then
            MessageBox.Show("Please select a job to edit.", "Selection Required", MessageBoxButton.OK, MessageBoxImage.Information)
            Return
        End If

        Dim wizard As New BackupJobWizard(selectedJob) With {
            .Owner = Window.GetWindow(Me)
        }
        If wizard.ShowDialog() = True Then
            _lastManualActionTime = DateTime.Now
            Await SyncWithServiceAsync()
        End If
    End Sub

    Public Async Sub RunNowButton_Click(sender As Object, e As RoutedEventArgs)

        Dim selectedJob As BackupJob = TryCast(JobsGrid.SelectedItem, BackupJob)
        If selectedJob Is Nothing Then
            MessageBox.Show("Please select a job to run.", "Selection Required", MessageBoxButton.OK, MessageBoxImage.Information)
            Return
        End If

        ' A Nothing status becomes "", which IsActiveExecutionStatus reports as inactive.
        Dim normalizedStatus = If(selectedJob.Status, "")
        Dim jobActive = IsActiveExecutionStatus(normalizedStatus)


        If jobActive Then
            MessageBox.Show("This job is already in progress.", "Job Busy", MessageBoxButton.OK, MessageBoxImage.Warning)
            Return
        End If

        Try
            _lastManualActionTime = DateTime.Now
            Dim vssSnapshotPath = ""
            ' The counters and the snapshot store are cleared before validation, so both the
            ' failure path and the start path begin from zero.
            selectedJob.LiveLog.Clear()
            selectedJob.ProgressValue = 0
            selectedJob.FileCount = 0
            selectedJob.TotalBytes = 0
            selectedJob.SourceBytes = 0
            selectedJob.LastErrorMessage = String.Empty
            BackupProgressSnapshotStore.Instance.Reset(selectedJob)

            ' An empty result means validation passed; any other text is the message shown to the
            ' user.
            Dim validationFailureMessage = Await ValidateCloudAccountForManualRunAsync(selectedJob)

            If Not String.IsNullOrWhiteSpace(validationFailureMessage) Then
                PrepareManualRunFailureState(selectedJob, validationFailureMessage)
                ' The store is synced after the failure state is written, so the window opened
                ' next shows it.
                BackupProgressSnapshotStore.Instance.SyncFromJob(selectedJob)

                ' The window is shown without blocking, and Return skips the service call. The job
                ' keeps the "Backup could not start" message that the sync's
                ' isStartupBackupFailure check looks for.
                Dim failureProgressDialog As New ManualRunProgressWindow(selectedJob) With {
                    .Owner = Window.GetWindow(Me)
                }
                failureProgressDialog.Show()
                Return
            End If

            selectedJob.Status = If(selectedJob.RequiresVss, "Snapshotting...", "Initializing...")
            selectedJob.Status = "Running..."

            ' A False reply becomes an exception, so the Catch block handles it the same way as a
            ' pipe error.
            If Not Await _pipeClient.RunNowAsync(
                    selectedJob.JobId,
                    vssSnapshotPath) Then Throw New Exception("The backup service did not start the job.")

            BackupProgressSnapshotStore.Instance.SyncFromJob(selectedJob)

            Dim progressDialog As New ManualRunProgressWindow(selectedJob) With {
                .Owner = Window.GetWindow(Me)
            }
            progressDialog.Show()
            Await SyncWithServiceAsync()

        Catch ex As Exception
            ' This message does not begin with "Backup could not start", so a later sync may
            ' replace this Failed status once the job is inactive.
            selectedJob.ProgressValue = 0
            selectedJob.LastErrorMessage = ex.Message
            selectedJob.Status = "Failed"
            MessageBox.Show($"Execution Error: {ex.Message}", "Job Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try

    End Sub

    Public Async Sub DeleteButton_Click(sender As Object, e As RoutedEventArgs)
        Dim selectedJob = TryCast(JobsGrid.SelectedItem, BackupJob)
        ' With nothing selected, the method returns without a prompt.
        If selectedJob Is Nothing Then Return

        If MessageBox.Show($"Are you sure you want to delete '{selectedJob.Name}'?", "Confirm Delete", MessageBoxButton.YesNo, MessageBoxImage.Warning) = MessageBoxResult.Yes Then
            Try
                _lastManualActionTime = DateTime.Now
                ' A failure in either the delete or the resync lands in the same Catch block.
                Await _pipeClient.DeleteJobAsync(selectedJob.JobId)
                Await SyncWithServiceAsync()
            Catch ex As Exception
                MessageBox.Show($"Delete Failed: {ex.Message}", "Service Error", MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Returns the first problem found, or String.Empty when the run may start. LocalNetwork jobs
    ''' skip every account check.
    ''' </summary>
    Private Async Function ValidateCloudAccountForManualRunAsync(
    ByVal job As BackupJob) As Task(Of String)

        If job Is Nothing Then
            Return "Backup could not start because the selected job is unavailable."
        End If

        If job.ProviderType = ProviderType.LocalNetwork Then
            Return String.Empty
        End If

        Dim providerName = GetProviderDisplayName(job.ProviderType)

        If String.IsNullOrWhiteSpace(job.CloudAccountId) Then

            Return $"Backup could not start.{Environment.NewLine}" &
           $"No linked {providerName} account is assigned to this backup job.{Environment.NewLine}" &
           "Please open Accounts Center and link the required account, or edit this job and select another linked account."
        End If

        ' Nothing here means the id no longer resolves to a stored account.
        Dim account = _cloudAccountRepository.GetAccountById(job.CloudAccountId)

        If account Is Nothing Then

            Return $"Backup could not start.{Environment.NewLine}" &
           $"The linked {providerName} account for this backup job is no longer available or has been un-linked.{Environment.NewLine}" &
           "Please re-link the account in Accounts Center, or edit this job and select another linked account."
        End If

        ' Catches an account that still exists but belongs to a different provider than the job.
        If account.ProviderType <> job.ProviderType Then

            Return $"Backup could not start.{Environment.NewLine}" &
           $"The linked cloud account for this backup job no longer matches the configured provider.{Environment.NewLine}" &
           $"Please edit this job and select a valid {providerName} account."
        End If

        ' Every check above runs synchronously; this Await only completes the Async signature.
        Await Task.CompletedTask

        Return String.Empty
    End Function

    Private Async Function SyncWithServiceAsync() As Task
        ' The guard is checked and set on the UI thread by every caller here, so a second call
        ' simply returns and does no work.
        If _isSyncing Then Return
        _isSyncing = True

        Try
            ' The service list is merged on the dispatcher because MainWindow.Jobs is bound to the
            ' grid.
            Dim serviceJobs = Await _pipeClient.GetJobsAsync()
            Dim wasRunningAnything As Boolean = False
            Await Dispatcher.InvokeAsync(Sub()
                                             For Each remoteJob In serviceJobs
                                                 ' Jobs are matched by JobId and the existing objects
                                                 ' are updated in place. Bindings and open progress
                                                 ' windows therefore see the changes.
                                                 Dim existing = MainWindow.Jobs.FirstOrDefault(Function(j) j.JobId = remoteJob.JobId)

                                                 If existing IsNot Nothing Then
                                                     Dim oldStatus = If(existing.Status, "").ToLowerInvariant()
                                                     Dim remoteStatus = If(remoteJob.Status, "")
                                                     Dim newStatus = remoteStatus.ToLowerInvariant()

                                                     ' Flags a finish. For example, a local "Running..."
                                                     ' with a remote "Success" sets wasRunningAnything.
                                                     If (oldStatus.Contains("running") OrElse oldStatus.Contains("snapshot")) AndAlso
                                                             ((remoteJob.Status = "Success" OrElse remoteStatus.StartsWith("Failed")) OrElse remoteJob.Status = "Cancelled") Then
                                                         wasRunningAnything = True
                                                     End If

                                                     existing.Name = remoteJob.Name
                                                     ' Computed from the local status before any
                                                     ' overwrite. While it is true, only the name, file
                                                     ' count, zero progress and schedule come from the
                                                     ' service.
                                                     Dim isActive = IsActiveExecutionStatus(existing.Status)

                                                     ' A zero from the service is always taken, even
                                                     ' while the job is locally active.
                                                     If remoteJob.ProgressValue = 0 Then
                                                         existing.ProgressValue = 0
                                                     End If

                                                     ' Keep a local "Backup could not start" failure visible instead of
                                                     ' overwriting it with the service's success, idle or deferred status.
                                                     Dim isStartupBackupFailure = (oldStatus = "failed") AndAlso existing.ProgressValue = 0 AndAlso
                                                          (Not String.IsNullOrWhiteSpace(existing.LastErrorMessage)) AndAlso
                                                          (existing.LastErrorMessage.StartsWith("Backup could not start", StringComparison.OrdinalIgnoreCase)) AndAlso
                                                           Not isActive AndAlso (remoteStatus = "Success" OrElse newStatus = "idle" OrElse newStatus.Contains("deferred"))


                                                     ' Example: local "Failed", zero progress, a "Backup
                                                     ' could not start..." message, and remote "Idle"
                                                     ' gives isStartupBackupFailure = True, so the local
                                                     ' failure is kept.
                                                     If Not isActive AndAlso Not isStartupBackupFailure Then
                                                         existing.Status = remoteJob.Status
                                                         existing.ProgressValue = remoteJob.ProgressValue
                                                         existing.LastErrorMessage = remoteJob.LastErrorMessage
                                                     End If

                                                     existing.FileCount = remoteJob.FileCount


                                                     ' Always sync schedule properties, even if status update is suppressed.
                                                     ' This ensures the "Next Scheduled" and "Frequency" are always up to date.
                                                     If remoteJob.Schedule IsNot Nothing Then
                                                         existing.Schedule.Frequency = remoteJob.Schedule.Frequency
                                                         existing.Schedule.RunTime = remoteJob.Schedule.RunTime
                                                         existing.Schedule.DayOfWeek = remoteJob.Schedule.DayOfWeek
                                                         existing.Schedule.DaysOfWeekList = remoteJob.Schedule.DaysOfWeekList
                                                     End If

                                                     existing.NextScheduledRun = ""
                                                 Else
                                                     ' A job the page has not seen before is added as the
                                                     ' service's own object.
                                                     MainWindow.Jobs.Add(remoteJob)
                                                 End If
                                             Next

                                             ' Any local job whose id the service no longer
                                             ' returns is removed.
                                             Dim serviceJobIds = serviceJobs.Select(Function(s) s.JobId).ToList()
                                             Dim jobsToRemove = MainWindow.Jobs.Where(Function(m) Not serviceJobIds.Contains(m.JobId)).ToList()
                                             For Each staleJob In jobsToRemove
                                                 MainWindow.Jobs.Remove(staleJob)
                                             Next
                                         End Sub)

            ' If any job moved from a running/snapshot state to a finished state, clean up leftover snapshots.
            If wasRunningAnything Then
                ' Runs on the thread pool so the UI thread is not blocked.
                Await Task.Run(Sub() VssBackup.CleanupSnapshots())
            End If

        Catch ex As Exception
            ' Errors are only written to debug output; the next timer tick tries again.
            Debug.WriteLine("Sync Heartbeat Error: " & ex.Message)
        Finally
            ' Clearing the flag in Finally makes sure a failed sync does not block every later
            ' one.
            _isSyncing = False
        End Try
    End Function

    Private Async Sub TasksPage_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Bind to global collection
        If JobsGrid IsNot Nothing Then
            ' The grid shows the shared collection, so other pages that hold the same job objects
            ' see the same updates.
            JobsGrid.ItemsSource = MainWindow.Jobs
        End If
        Await SyncWithServiceAsync()
        ' The timer starts only after the first sync, so the first tick cannot overlap it.
        _refreshTimer.Start()
    End Sub
End Class
