' Holds per-job progress display state that raises change notifications, plus a process-wide store
' that keeps one such snapshot per job ID. Every store call first fetches or creates the snapshot
' and resyncs it from the BackupJob, then applies a reset, a progress event or a completion. Each
' call ends by copying TargetProgressValue into job.DisplayProgressValue. TargetProgressValue only
' rises through its setter, so reset, failure and cancellation write the field directly to drop it
' to zero. Text properties turn null into empty or 'N/A' and notify only on a real change.
Imports System
Imports System.ComponentModel
Imports System.Collections.Concurrent
Imports ElbeVex.Core

''' <summary>
''' Centralizes progress displayed for a specific backup job so that
''' multiple UI layers can stay in sync without re-deriving state.
''' </summary>
Public Class BackupProgressSnapshot
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Placeholder texts shown until Reset, SyncFromJob or an event overwrites them.
    ''' </summary>
    Private _jobName As String = String.Empty
    Private _targetProgressValue As Double
    Private _currentOperation As String = "Waiting to start..."
    Private _phaseText As String = "Waiting"
    Private _currentItemText As String = "Waiting to start..."
    Private _detailText As String = String.Empty
    Private _transferRateText As String = "N/A"
    Private _etaText As String = "N/A"

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Sub New(jobId As Guid)
        Me.JobId = jobId
    End Sub

    Public ReadOnly Property JobId As Guid

    Public Property JobName As String
        Get
            Return _jobName
        End Get
        Set(value As String)
            ' Null becomes empty, and an ordinal-equal value raises no event; every text property
            ' below follows this pattern.
            value = If(value, String.Empty)
            If String.Equals(_jobName, value, StringComparison.Ordinal) Then Return
            _jobName = value
            RaisePropertyChanged(NameOf(JobName))
        End Set
    End Property

    Public Property TargetProgressValue As Double
        Get
            Return _targetProgressValue
        End Get
        Set(value As Double)
            ' Clamps to the range from the current value to 100, so the setter never lowers the
            ' value. At 40, setting 30 keeps 40 and setting 150 gives 100.
            value = Math.Max(_targetProgressValue, Math.Min(100, value))
            ' Changes under 0.01 are ignored, so moving from 40 to 40.005 raises nothing.
            If Math.Abs(_targetProgressValue - value) < 0.01 Then Return
            _targetProgressValue = value
            RaisePropertyChanged(NameOf(TargetProgressValue))
        End Set
    End Property

    Public Property CurrentOperation As String
        Get
            Return _currentOperation
        End Get
        Set(value As String)
            value = If(value, String.Empty)
            If String.Equals(_currentOperation, value, StringComparison.Ordinal) Then Return
            _currentOperation = value
            RaisePropertyChanged(NameOf(CurrentOperation))
        End Set
    End Property

    Public Property PhaseText As String
        Get
            Return _phaseText
        End Get
        Private Set(value As String)
            value = If(value, String.Empty)
            If String.Equals(_phaseText, value, StringComparison.Ordinal) Then Return
            _phaseText = value
            RaisePropertyChanged(NameOf(PhaseText))
        End Set
    End Property

    Public Property CurrentItemText As String
        Get
            Return _currentItemText
        End Get
        Private Set(value As String)
            value = If(value, String.Empty)
            If String.Equals(_currentItemText, value, StringComparison.Ordinal) Then Return
            _currentItemText = value
            RaisePropertyChanged(NameOf(CurrentItemText))
        End Set
    End Property

    Public Property DetailText As String
        Get
            Return _detailText
        End Get
        Private Set(value As String)
            value = If(value, String.Empty)
            If String.Equals(_detailText, value, StringComparison.Ordinal) Then Return
            _detailText = value
            RaisePropertyChanged(NameOf(DetailText))
        End Set
    End Property

    Public Property TransferRateText As String
        Get
            Return _transferRateText
        End Get
        Private Set(value As String)
            ' Rate and ETA fall back to 'N/A' rather than empty when set to null.
            value = If(value, "N/A")
            If String.Equals(_transferRateText, value, StringComparison.Ordinal) Then Return
            _transferRateText = value
            RaisePropertyChanged(NameOf(TransferRateText))
        End Set
    End Property

    Public Property EtaText As String
        Get
            Return _etaText
        End Get
        Private Set(value As String)
            value = If(value, "N/A")
            If String.Equals(_etaText, value, StringComparison.Ordinal) Then Return
            _etaText = value
            RaisePropertyChanged(NameOf(EtaText))
        End Set
    End Property

    ''' <summary>
    ''' Starts a fresh display. The percent is forced to zero and the event is raised even when it
    ''' was already zero. Operation text comes from the job's last error, or else its status.
    ''' </summary>
    Public Sub Reset(job As BackupJob)
        If job Is Nothing Then Return

        JobName = job.Name
        _targetProgressValue = 0
        RaisePropertyChanged(NameOf(TargetProgressValue))
        CurrentOperation = BuildOperationText(job.Status, job.LastErrorMessage)
        PhaseText = If(job.Status, "Waiting")
        CurrentItemText = CurrentOperation
        DetailText = String.Empty
        TransferRateText = "N/A"
        EtaText = "N/A"
    End Sub

    ''' <summary>
    ''' Refreshes from the job without losing progress. A positive ProgressValue can only raise the
    ''' percent through the setter, while a failed or cancelled status drops it to zero. A blank
    ''' operation text keeps the previous CurrentOperation.
    ''' </summary>
    Public Sub SyncFromJob(job As BackupJob)
        If job Is Nothing Then Return

        JobName = job.Name

        ' Failed/cancelled states should not show stale progress from older runs.
        If String.Equals(job.Status, "Failed", StringComparison.OrdinalIgnoreCase) OrElse
           String.Equals(job.Status, "Cancelled", StringComparison.OrdinalIgnoreCase) Then
            _targetProgressValue = 0
            RaisePropertyChanged(NameOf(TargetProgressValue))
        ElseIf job.ProgressValue > 0 Then
            TargetProgressValue = job.ProgressValue
        End If

        Dim operationText = BuildOperationText(job.Status, job.LastErrorMessage)
        If Not String.IsNullOrWhiteSpace(operationText) Then
            CurrentOperation = operationText
        End If
        PhaseText = If(job.Status, "Waiting")
        CurrentItemText = CurrentOperation
        DetailText = String.Empty
        TransferRateText = "N/A"
        EtaText = "N/A"
    End Sub

    ''' <summary>
    ''' Percent goes through the clamping setter, so an out-of-order lower value is ignored. A blank
    ''' composed text keeps the last operation, and CurrentItemText falls back to that operation
    ''' text.
    ''' </summary>
    Public Sub ApplyProgress(progress As JobProgressEvent)
        If progress Is Nothing Then Return

        TargetProgressValue = progress.Percent

        Dim operationText = BuildOperationText(progress)
        If Not String.IsNullOrWhiteSpace(operationText) Then
            CurrentOperation = operationText
        End If

        PhaseText = If(progress.Phase, String.Empty)
        CurrentItemText = If(String.IsNullOrWhiteSpace(progress.CurrentItem), CurrentOperation, progress.CurrentItem)
        DetailText = ExtractDetailText(progress.Message)

        ' Rate and ETA are reformatted on every event, so a missing value shows 'N/A' rather than
        ' the previous reading.
        TransferRateText = FormatTransferRate(progress.ThroughputBytesPerSecond)
        EtaText = FormatEta(progress.EstimatedSecondsRemaining)
    End Sub

    ''' <summary>
    ''' Success forces 100, while cancellation and failure write zero directly to bypass the
    ''' non-decreasing setter. Rate and ETA are cleared in all three cases.
    ''' </summary>
    Public Sub ApplyCompletion(completion As JobCompletedEvent, existingJob As BackupJob)
        If completion Is Nothing Then Return

        If completion.IsSuccess Then
            TargetProgressValue = 100
            CurrentOperation = "Backup completed successfully"
            PhaseText = "Completed"
            CurrentItemText = "Backup completed successfully"
            DetailText = String.Empty
        ElseIf completion.IsCancelled Then
            ' Prevent stale/high percent from old runs from surviving cancellation.
            _targetProgressValue = 0
            RaisePropertyChanged(NameOf(TargetProgressValue))
            CurrentOperation = "Backup cancelled by user"
            PhaseText = "Cancelled"
            CurrentItemText = "Backup cancelled by user"
            DetailText = String.Empty
        Else
            ' Prevent stale/high percent from old runs from surviving failures.
            _targetProgressValue = 0
            RaisePropertyChanged(NameOf(TargetProgressValue))
            ' The failure text is the event's ErrorMessage when present, else the job's Status.
            ' PhaseText uses the job's Status, or 'Failed' when there is no job.
            CurrentOperation = BuildOperationText(If(existingJob Is Nothing, String.Empty, existingJob.Status), completion.ErrorMessage)
            PhaseText = If(existingJob?.Status, "Failed")
            CurrentItemText = CurrentOperation
            DetailText = String.Empty
        End If

        TransferRateText = "N/A"
        EtaText = "N/A"
    End Sub

    Private Shared Function BuildOperationText(progress As JobProgressEvent) As String
        If progress Is Nothing Then Return String.Empty
        Return ComposeProgressText(progress.Phase, progress.CurrentItem, progress.Message)
    End Function

    ''' <summary>
    ''' A non-blank last error wins over the status: status 'Failed' with error 'Disk full' gives
    ''' 'Disk full'.
    ''' </summary>
    Private Shared Function BuildOperationText(status As String, lastError As String) As String
        If Not String.IsNullOrWhiteSpace(lastError) Then
            Return lastError
        End If

        Return If(status, String.Empty)
    End Function

    ''' <summary>
    ''' Keeps the text before the first ' | ' separator, so 'Copying | 3 of 10' gives 'Copying'. A
    ''' message without the separator is returned whole.
    ''' </summary>
    Private Shared Function ExtractDetailText(message As String) As String
        If String.IsNullOrWhiteSpace(message) Then Return String.Empty

        Dim parts = message.Split(New String() {" | "}, StringSplitOptions.None)
        If parts.Length > 1 Then
            Return parts(0)
        End If

        Return message
    End Function

    ''' <summary>
    ''' Divides by 1024 while the value is at least 1024 and a larger unit remains. For example,
    ''' 1,536,000 B/s becomes 1500 KB/s, then about 1.46 MB/s, shown as '1.5 MB/s'. Values beyond
    ''' 1024 TB/s stay in TB/s.
    ''' </summary>
    Private Shared Function FormatTransferRate(bytesPerSecond As Double) As String
        If bytesPerSecond <= 0 Then Return "N/A"

        Dim units = New String() {"B/s", "KB/s", "MB/s", "GB/s", "TB/s"}
        Dim value = bytesPerSecond
        Dim unitIndex = 0

        While value >= 1024 AndAlso unitIndex < units.Length - 1
            value /= 1024
            unitIndex += 1
        End While

        Return $"{value:F1} {units(unitIndex)}"
    End Function

    ''' <summary>
    ''' Example: 3725 s gives "01:02:05", 90000 s gives "25:00:00" and 125 s gives "02:05". Missing,
    ''' zero or negative values give "N/A".
    ''' </summary>
    Private Shared Function FormatEta(secondsRemaining As Double?) As String
        If Not secondsRemaining.HasValue OrElse secondsRemaining.Value <= 0 Then
            Return "N/A"
        End If

        Dim span = TimeSpan.FromSeconds(secondsRemaining.Value)

        If span.TotalHours >= 1 Then
            ' Hours come from TotalHours, so whole days fold into the hour count instead of being
            ' dropped.
            Return $"{Math.Floor(span.TotalHours):00}:{span:mm\:ss}"
        End If

        Return span.ToString("mm\:ss")
    End Function

    ''' <summary>
    ''' Uses the same priority as ComposeProgressDetail in the event processor, except that an empty
    ''' result falls back to the phase.
    ''' </summary>
    Private Shared Function ComposeProgressText(phase As String, currentItem As String, message As String) As String
        If Not String.IsNullOrWhiteSpace(currentItem) AndAlso Not String.IsNullOrWhiteSpace(message) Then
            Return $"{currentItem} ({message})"
        End If

        If Not String.IsNullOrWhiteSpace(currentItem) Then
            Return currentItem
        End If

        If Not String.IsNullOrWhiteSpace(message) Then
            Return message
        End If

        Return If(phase, String.Empty)
    End Function

    ''' <summary>
    ''' Raised on the caller's thread; the event processor calls in from inside Dispatcher.Invoke.
    ''' </summary>
    Private Sub RaisePropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
End Class

''' <summary>
''' Maintains the latest progress snapshot per job so every surface binds to the same data.
''' </summary>
Public NotInheritable Class BackupProgressSnapshotStore
    ''' <summary>
    ''' Single shared instance; the private constructor prevents other instances.
    ''' </summary>
    Private Shared ReadOnly _instance As New BackupProgressSnapshotStore()
    ''' <summary>
    ''' Keyed by JobId; no member of this class removes entries.
    ''' </summary>
    Private ReadOnly _snapshots As New ConcurrentDictionary(Of Guid, BackupProgressSnapshot)()

    Public Shared ReadOnly Property Instance As BackupProgressSnapshotStore
        Get
            Return _instance
        End Get
    End Property

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Every store operation goes through here: the snapshot is fetched or created, resynced from
    ''' the job, and its percent copied to DisplayProgressValue. A null job throws, so Reset and
    ''' SyncFromJob throw on null while the Apply methods return early.
    ''' </summary>
    Public Function GetOrCreate(job As BackupJob) As BackupProgressSnapshot
        If job Is Nothing Then Throw New ArgumentNullException(NameOf(job))

        ' GetOrAdd may run the factory more than once under contention, but only one snapshot is
        ' kept per ID.
        Dim snapshot = _snapshots.GetOrAdd(job.JobId, Function(id) New BackupProgressSnapshot(id))
        snapshot.SyncFromJob(job)
        job.DisplayProgressValue = snapshot.TargetProgressValue
        Return snapshot
    End Function

    ''' <summary>
    ''' The resync in GetOrCreate runs first and the reset second, so DisplayProgressValue ends at
    ''' the reset's zero.
    ''' </summary>
    Public Sub Reset(job As BackupJob)
        Dim snapshot = GetOrCreate(job)
        snapshot.Reset(job)
        job.DisplayProgressValue = snapshot.TargetProgressValue
    End Sub

    Public Sub SyncFromJob(job As BackupJob)
        Dim snapshot = GetOrCreate(job)
        snapshot.SyncFromJob(job)
        job.DisplayProgressValue = snapshot.TargetProgressValue
    End Sub

    ''' <summary>
    ''' The job is resynced before the event is applied, so the event's percent is measured against
    ''' the higher of the stored and job values, unless a failed or cancelled status first zeroes
    ''' it.
    ''' </summary>
    Public Sub ApplyProgress(progress As JobProgressEvent, job As BackupJob)
        If progress Is Nothing OrElse job Is Nothing Then Return

        Dim snapshot = GetOrCreate(job)
        snapshot.ApplyProgress(progress)
        job.DisplayProgressValue = snapshot.TargetProgressValue
    End Sub

    ''' <summary>
    ''' A failed or cancelled job status already zeroes the percent during the resync, and
    ''' ApplyCompletion then sets the final texts.
    ''' </summary>
    Public Sub ApplyCompletion(completion As JobCompletedEvent, job As BackupJob)
        If completion Is Nothing OrElse job Is Nothing Then Return

        Dim snapshot = GetOrCreate(job)
        snapshot.ApplyCompletion(completion, job)
        job.DisplayProgressValue = snapshot.TargetProgressValue
    End Sub
End Class
