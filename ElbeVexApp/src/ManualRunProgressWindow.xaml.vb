' Follows one backup job in a WPF window while the job runs. It listens to the job's property
' changes and to its live log, inserts a file-count header once, and appends one summary block
' when the run ends. It also switches the Stop and Close buttons between the running and the
' finished state. Success is detected from a completion phrase in the newest log line, while
' failure or cancellation is detected from the Status property. A deferred check after loading
' catches a terminal status that was set before the handlers were attached, and the Stop button
' sends a cancel request through BackupPipeClient.
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading

Public Class ManualRunProgressWindow
    Private ReadOnly _job As Core.BackupJob
    Private ReadOnly _viewModel As ManualRunProgressViewModel
    Private ReadOnly _startTime As DateTime

    ''' <summary>
    ''' Each of these flags is set before its text is added or queued, so the header and the summary
    ''' are written at most once per window.
    ''' </summary>
    Private _fileCountHeaderInjected As Boolean = False
    Private _finalSummaryInjected As Boolean = False
    ''' <summary>
    ''' Stays True from the Stop click until the cancel request is refused or throws while the job
    ''' is still running, and keeps Stop disabled during that time.
    ''' </summary>
    Private _stopRequested As Boolean = False

    Public Sub New(job As Core.BackupJob)
        InitializeComponent()
        _job = job
        _viewModel = New ManualRunProgressViewModel(job)
        DataContext = _viewModel
        ' The Duration line in the summary is measured from this moment, not from when the job
        ' itself started.
        _startTime = DateTime.Now

        AddHandler _job.PropertyChanged, AddressOf Job_PropertyChanged
        AddHandler _job.LiveLog.CollectionChanged, AddressOf LiveLog_CollectionChanged

        ' Defensive initial-state handling in case a terminal update fired before
        ' this window fully subscribed to job events.
        Dispatcher.BeginInvoke(Sub()
                                   HandleInitialStateIfNeeded()
                               End Sub, DispatcherPriority.Loaded)
    End Sub

    ''' <summary>
    ''' Runs directly on the UI thread at Loaded priority. It sets the buttons for whatever status
    ''' the job already has, but it adds a summary only for failed or cancelled jobs, because
    ''' success is only recognised from log lines.
    ''' </summary>
    Private Sub HandleInitialStateIfNeeded()
        If _job Is Nothing Then Exit Sub

        Dim status = If(_job.Status, "").ToLowerInvariant()
        UpdateButtonStateForCurrentStatus()

        If _finalSummaryInjected Then Exit Sub
        ' The prefix test matches any status that starts with "failed", however much text follows
        ' it.
        If status.StartsWith("failed") OrElse status = "cancelled" Then
            _finalSummaryInjected = True
            Dim elapsed = DateTime.Now - _startTime
            AppendFinalSummary(elapsed)
            SetTerminalButtonState()
            LogScrollViewer.ScrollToEnd()
        End If
    End Sub

    ''' <summary>
    ''' Every Add or Insert on the log raises this handler. Only the last line is inspected, and the
    ''' match ignores case, so "Backup Completed Successfully" also counts.
    ''' </summary>
    Private Sub LiveLog_CollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
        LogScrollViewer.ScrollToEnd()

        ' The log is scrolled before this early exit, so lines added after the summary still
        ' scroll into view.
        If _finalSummaryInjected Then Exit Sub

        If _job.LiveLog Is Nothing OrElse _job.LiveLog.Count = 0 Then Exit Sub
        Dim lastLine = _job.LiveLog(_job.LiveLog.Count - 1)
        If String.IsNullOrWhiteSpace(lastLine) Then Exit Sub

        Dim normalized = lastLine.ToLowerInvariant()

        If normalized.Contains("| completed |") OrElse normalized.Contains("backup completed successfully") Then
            _finalSummaryInjected = True
            Dim elapsed = DateTime.Now - _startTime

            ' The summary is deferred at Background priority so the log is not changed while its
            ' own change notification is still being delivered.
            Dispatcher.BeginInvoke(Sub()
                                       AppendFinalSummary(elapsed)
                                       SetTerminalButtonState()
                                       LogScrollViewer.ScrollToEnd()
                                   End Sub, DispatcherPriority.Background)
        End If
    End Sub

    Private Sub Job_PropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        ' The three header lines go in at indexes 0 to 2, above existing output. The inserts raise
        ' LiveLog_CollectionChanged, but the last line is unchanged, so those calls cannot trigger
        ' a summary.
        If Not _fileCountHeaderInjected AndAlso e.PropertyName = NameOf(Core.BackupJob.FileCount) Then
            If _job.FileCount > 0 Then
                _fileCountHeaderInjected = True

                _job.LiveLog.Insert(0, "--------------------------------------------------")
                _job.LiveLog.Insert(1, $"FILES: {_job.FileCount}")
                _job.LiveLog.Insert(2, "--------------------------------------------------")
            End If
        End If

        If e.PropertyName = NameOf(Core.BackupJob.Status) Then
            Dim status = If(_job.Status, "").ToLowerInvariant()

            ' Status changes alone decide the button state, while the summary here covers only the
            ' failed and cancelled cases.
            If IsTerminalStatus(status) Then
                SetTerminalButtonState()
            Else
                SetActiveButtonState()
            End If

            If Not _finalSummaryInjected AndAlso (status.StartsWith("failed") OrElse status = "cancelled") Then
                _finalSummaryInjected = True
                Dim elapsed = DateTime.Now - _startTime

                Dispatcher.BeginInvoke(Sub()
                                           AppendFinalSummary(elapsed)
                                           SetTerminalButtonState()
                                           LogScrollViewer.ScrollToEnd()
                                       End Sub, DispatcherPriority.Background)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Callers pass lowercased text. "success" and "cancelled" must match exactly, "failed" is a
    ''' prefix, and "deferred" or "license" may appear anywhere. For example, "running" gives False.
    ''' </summary>
    Private Function IsTerminalStatus(status As String) As Boolean
        If String.IsNullOrWhiteSpace(status) Then Return False
        Return status = "success" OrElse status = "cancelled" OrElse status.StartsWith("failed") OrElse status.Contains("deferred") OrElse status.Contains("license")
    End Function

    Private Sub UpdateButtonStateForCurrentStatus()
        Dim status = If(_job?.Status, "").ToLowerInvariant()
        If IsTerminalStatus(status) Then
            SetTerminalButtonState()
        Else
            SetActiveButtonState()
        End If
    End Sub

    Private Sub SetActiveButtonState()
        ' Mid-run state: close must remain unavailable. Stop is allowed here,
        ' but if stop was requested and we're still waiting for terminal
        ' confirmation, keep Stop disabled to prevent duplicate requests.
        CloseButton.IsEnabled = False

        If _stopRequested Then
            CancelButton.IsEnabled = False
        Else
            CancelButton.IsEnabled = True
        End If
    End Sub

    Private Sub SetTerminalButtonState()
        CancelButton.IsEnabled = False
        CloseButton.IsEnabled = True
    End Sub

    ''' <summary>
    ''' The check on an existing "SUMMARY" line is a second guard beside the flag. It also stops a
    ''' second block when a summary already exists in the log before this window added one.
    ''' </summary>
    Private Sub AppendFinalSummary(elapsed As TimeSpan)
        Dim status = If(_job.Status, "").ToLowerInvariant()

        If _job.LiveLog IsNot Nothing AndAlso _job.LiveLog.Any(Function(line) String.Equals(line, "SUMMARY", StringComparison.OrdinalIgnoreCase)) Then Return

        _job.LiveLog.Add(String.Empty)
        _job.LiveLog.Add("--------------------------------------------------")
        _job.LiveLog.Add("SUMMARY")
        _job.LiveLog.Add("--------------------------------------------------")

        If status = "success" Then
            Dim sourceBytes = _job.SourceBytes
            Dim transferredBytes = _job.TotalBytes
            Dim sourceText = Core.LoggingProvider.FormatSize(sourceBytes)
            Dim backupText = Core.LoggingProvider.FormatSize(transferredBytes)
            ' Example: with 1,000 source bytes and 400 transferred, (600 / 1000) * 100 gives
            ' "60.00%". If more bytes are transferred than the source holds, the negative result
            ' is clamped to 0. With a source size of 0 the value stays 0.
            Dim spaceSaved As Double = 0
            If sourceBytes > 0 Then
                spaceSaved = ((CDbl(sourceBytes - transferredBytes) / CDbl(sourceBytes)) * 100)
                If spaceSaved < 0 Then spaceSaved = 0
            End If

            _job.LiveLog.Add($"Source Size:        {sourceText}")
            _job.LiveLog.Add($"Backup Size:        {backupText}")
            _job.LiveLog.Add($"Space Saved:        {spaceSaved:F2}%")
        ElseIf status.StartsWith("failed") Then
            _job.LiveLog.Add("Source Size:        N/A")
            _job.LiveLog.Add("Backup Size:        N/A")
            _job.LiveLog.Add("Space Saved:        N/A")
            _job.LiveLog.Add("Result:             Failed")
        ElseIf status = "cancelled" Then
            _job.LiveLog.Add("Source Size:        N/A")
            _job.LiveLog.Add("Backup Size:        N/A")
            _job.LiveLog.Add("Space Saved:        N/A")
            _job.LiveLog.Add("Result:             Cancelled")
        Else
            Dim sourceBytes = _job.SourceBytes
            Dim transferredBytes = _job.TotalBytes
            Dim sourceText = Core.LoggingProvider.FormatSize(sourceBytes)
            Dim backupText = Core.LoggingProvider.FormatSize(transferredBytes)
            Dim spaceSaved As Double = 0
            If sourceBytes > 0 Then
                spaceSaved = ((CDbl(sourceBytes - transferredBytes) / CDbl(sourceBytes)) * 100)
                If spaceSaved < 0 Then spaceSaved = 0
            End If

            _job.LiveLog.Add($"Source Size:        {sourceText}")
            _job.LiveLog.Add($"Backup Size:        {backupText}")
            _job.LiveLog.Add($"Space Saved:        {spaceSaved:F2}%")
        End If

        ' The elapsed time is counted from when the window was created. Whole days count as hours,
        ' so a run of 26 hours shows as 26:00:00.
        _job.LiveLog.Add($"Duration:           {Math.Floor(elapsed.TotalHours):00}:{elapsed:mm\:ss}")
        _job.LiveLog.Add("--------------------------------------------------")
    End Sub

    Private Sub CloseButton_Click(sender As Object, e As RoutedEventArgs)
        Close()
    End Sub

    ''' <summary>
    ''' Detaches both handlers so the job, which lives beyond this window, stops calling into it,
    ''' then disposes the view model.
    ''' </summary>
    Protected Overrides Sub OnClosing(e As CancelEventArgs)
        RemoveHandler _job.PropertyChanged, AddressOf Job_PropertyChanged
        RemoveHandler _job.LiveLog.CollectionChanged, AddressOf LiveLog_CollectionChanged
        _viewModel.Dispose()
        MyBase.OnClosing(e)
    End Sub

    ''' <summary>
    ''' Async Sub, so any exception that is not caught here would surface on the dispatcher. The Try
    ''' block below catches errors from the pipe call.
    ''' </summary>
    Private Async Sub CancelButton_Click(sender As Object, e As RoutedEventArgs)
        If _job Is Nothing OrElse _stopRequested Then Return

        Dim status = If(_job.Status, "").ToLowerInvariant()
        If IsTerminalStatus(status) Then
            SetTerminalButtonState()
            Return
        End If

        ' The flag is set and the button disabled before the await, so a second click cannot send
        ' another request while the first one is pending.
        _stopRequested = True
        CancelButton.IsEnabled = False

        If _job.LiveLog IsNot Nothing Then
            ' The notice is written only once, even when a refused request is retried with another
            ' click.
            Dim stopLineAlreadyAdded = _job.LiveLog.Any(Function(line) String.Equals(line, "Cancellation requested by user...", StringComparison.OrdinalIgnoreCase))
            If Not stopLineAlreadyAdded Then
                _job.LiveLog.Add("Cancellation requested by user...")
                LogScrollViewer.ScrollToEnd()
            End If
        End If

        Try
            Dim pipeClient As New BackupPipeClient()
            ' On acceptance nothing more happens here, and the buttons wait for a terminal Status
            ' to arrive through Job_PropertyChanged.
            Dim accepted = Await pipeClient.CancelJobAsync(_job.JobId)
            If Not accepted Then
                If _job.LiveLog IsNot Nothing Then
                    _job.LiveLog.Add("Stop request could not be accepted. The job may have already completed.")
                    LogScrollViewer.ScrollToEnd()
                End If

                ' The status is read again because the job may have finished during the await. In
                ' that case the window stays finished instead of offering Stop again.
                status = If(_job.Status, "").ToLowerInvariant()
                If Not IsTerminalStatus(status) Then
                    _stopRequested = False
                    SetActiveButtonState()
                Else
                    SetTerminalButtonState()
                End If
            End If
        Catch ex As Exception
            If _job.LiveLog IsNot Nothing Then
                _job.LiveLog.Add($"Stop request failed: {ex.Message}")
                LogScrollViewer.ScrollToEnd()
            End If

            ' A thrown request is handled like a refused one: Stop is offered again only if the
            ' job is still running.
            status = If(_job.Status, "").ToLowerInvariant()
            If Not IsTerminalStatus(status) Then
                _stopRequested = False
                SetActiveButtonState()
            Else
                SetTerminalButtonState()
            End If
        End Try
    End Sub
End Class
