' Turns incoming JSON event messages into updates of the matching BackupJob and of its shared
' progress snapshot. Each message is parsed into an IpcResponse whose Payload is a second JSON
' document. Message routes it to the progress or the completion path, and the update runs inside
' Application.Current.Dispatcher.Invoke. Parse errors and exceptions from the dispatched updates
' are caught once, at the entry point, and only written to debug output. Progress pushes the
' snapshot before changing the job, while completion changes the job first and the snapshot last.
Imports System
Imports System.Diagnostics
Imports System.Linq
Imports System.Windows
Imports System.Windows.Threading
Imports ElbeVex.Core
Imports Newtonsoft.Json

Public Class BackupPipeEventProcessor
    ''' <summary>
    ''' Used for both deserialization steps. NullValueHandling.Ignore leaves a member at its default
    ''' when its JSON value is null.
    ''' </summary>
    Private ReadOnly _jsonSettings As JsonSerializerSettings

    Public Sub New()
        _jsonSettings = New JsonSerializerSettings With {
            .DateFormatString = "yyyy-MM-ddTHH:mm:ss",
            .NullValueHandling = NullValueHandling.Ignore
        }
    End Sub

    ''' <summary>
    ''' Entry point for one raw message. Blank input and responses without a payload are dropped
    ''' silently, and message types other than PROGRESS and COMPLETED are ignored.
    ''' </summary>
    Public Sub ProcessIncomingEvent(json As String)
        If String.IsNullOrWhiteSpace(json) Then Return

        Try
            Dim response As IpcResponse = JsonConvert.DeserializeObject(Of IpcResponse)(json, _jsonSettings)
            If response Is Nothing OrElse Not response.HasPayload Then Return

            ' Dispatch based on message type
            If response.Message = "PROGRESS" Then
                ' Payload is a nested JSON string, and each handler deserializes it again into its
                ' own event type.
                ProcessProgressEvent(response.Payload)
            ElseIf response.Message = "COMPLETED" Then
                ProcessCompletedEvent(response.Payload)
            End If

        Catch ex As Exception
            ' Dispatcher.Invoke passes exceptions from the handlers back to this thread, so they
            ' end here along with parse failures. The event is lost and only its message text is
            ' written.
            Debug.WriteLine("[BackupPipeEventProcessor] Event Processing Error: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Applies one progress event to the job with the same JobId. Events for unknown IDs are
    ''' discarded without any log entry.
    ''' </summary>
    Private Sub ProcessProgressEvent(payload As String)
        If String.IsNullOrWhiteSpace(payload) Then Return

        Dim progressEvent As JobProgressEvent = JsonConvert.DeserializeObject(Of JobProgressEvent)(payload, _jsonSettings)
        If progressEvent Is Nothing Then Return

        ' Invoke blocks until the delegate has run on the application's dispatcher thread, so the
        ' caller waits for the job and snapshot changes.
        Application.Current.Dispatcher.Invoke(Sub()
                                                  ' Find matching job by ID
                                                  Dim job As BackupJob = MainWindow.Jobs.FirstOrDefault(Function(j) j.JobId = progressEvent.JobId)
                                                  ' The snapshot is pushed before the job fields below
                                                  ' change, so the store's resync still reads the
                                                  ' previous Status and ProgressValue. As a result the
                                                  ' snapshot percent only moves up from the job's last
                                                  ' value.
                                                  If job Is Nothing Then Return

                                                  ' --- Update Core Progress Data ---
                                                  BackupProgressSnapshotStore.Instance.ApplyProgress(progressEvent, job)

                                                  ' --- Update Size & Metrics ---
                                                  job.SourceBytes = progressEvent.SourceSizeBytes
                                                  ' If total size is known, update it; otherwise leave it to show source size
                                                  If progressEvent.TotalSizeBytes > 0 Then
                                                      ' A zero total keeps the previous TotalBytes,
                                                      ' whereas SourceBytes above is overwritten even when
                                                      ' the event reports zero.
                                                      job.TotalBytes = progressEvent.TotalSizeBytes
                                                  End If

                                                  ' --- Update Status ---
                                                  ' Format: "Phase - Detail (Message)"
                                                  job.Status = BuildProgressStatus(progressEvent)
                                                  ' Status example: Phase 'Copy', CurrentItem 'a.txt'
                                                  ' and Message '3/10' give 'Copy - a.txt (3/10)'.
                                                  ' Percent is copied unclamped here, unlike in the
                                                  ' snapshot.
                                                  job.ProgressValue = progressEvent.Percent

                                                  ' --- Update Live Log ---
                                                  If (progressEvent.AppendToLiveLog) AndAlso (job.LiveLog IsNot Nothing) Then
                                                      job.LiveLog.Add(BuildProgressLogLine(progressEvent))
                                                  End If
                                              End Sub)
    End Sub

    ''' <summary>
    ''' Looks up the job by JobId and then by Name, taking the first job with that name when several
    ''' share it.
    ''' </summary>
    Private Sub ProcessCompletedEvent(payload As String)
        If String.IsNullOrWhiteSpace(payload) Then Return

        Dim completedEvent As JobCompletedEvent = JsonConvert.DeserializeObject(Of JobCompletedEvent)(payload, _jsonSettings)
        If completedEvent Is Nothing Then Return

        Application.Current.Dispatcher.Invoke(Sub()
                                                  Dim job As BackupJob = MainWindow.Jobs.FirstOrDefault(Function(j) j.JobId = completedEvent.JobId)
                                                  If job Is Nothing Then
                                                      job = MainWindow.Jobs.FirstOrDefault(Function(j) j.Name = completedEvent.JobName)
                                                  End If

                                                  ' Outcomes are tested in the order success,
                                                  ' cancelled, failed. IsSuccess wins even if
                                                  ' IsCancelled is also set, and any other combination
                                                  ' counts as failure.
                                                  If completedEvent.IsSuccess Then
                                                      HandleSuccessfulCompletion(job, completedEvent)
                                                  ElseIf completedEvent.IsCancelled Then
                                                      HandleCancelledCompletion(job, completedEvent)
                                                  Else
                                                      HandleFailedCompletion(job, completedEvent)
                                                  End If

                                                  ' Runs after the handler has written Status, so the
                                                  ' store's resync already sees 'Success', 'Cancelled'
                                                  ' or 'Failed', and for the last two it drops the
                                                  ' snapshot percent to zero.
                                                  If job IsNot Nothing Then
                                                      BackupProgressSnapshotStore.Instance.ApplyCompletion(completedEvent, job)
                                                  End If
                                              End Sub)
    End Sub

    ''' <summary>
    ''' The notification is shown before the null check, so it appears even when no job matched the
    ''' event.
    ''' </summary>
    Private Sub HandleSuccessfulCompletion(job As BackupJob, completion As JobCompletedEvent)
        ' 1. Notification
        Dim finalSizeText As String = LoggingProvider.FormatSize(completion.TotalSize)
        Dim sourceSizeText As String = LoggingProvider.FormatSize(completion.SourceSize)

        NotificationHelper.ShowJobSuccess(completion.JobName, $"Source: {sourceSizeText} | Backup: {finalSizeText}")

        If job Is Nothing Then Return

        ' 2. Update Job Properties
        job.SourceBytes = completion.SourceSize
        job.TotalBytes = completion.TotalSize
        job.Status = "Success"
        job.ProgressValue = 100
        job.LastRunTime = completion.CompletionTime
        ' On success this field holds the source-to-backup size summary instead of an error. The
        ' snapshot's resync shows it as operation text until ApplyCompletion replaces it.
        job.LastErrorMessage = $"{sourceSizeText} -> {finalSizeText}"

        ' 3. Update Log
        If job.LiveLog IsNot Nothing Then
            job.LiveLog.Add($"Final Stats: {sourceSizeText} compressed to {finalSizeText}")
        End If

    End Sub

    ''' <summary>
    ''' Cancellation keeps ProgressValue but refreshes the sizes.
    ''' </summary>
    Private Sub HandleCancelledCompletion(job As BackupJob, completion As JobCompletedEvent)
        NotificationHelper.ShowJobCancelled(completion.JobName)

        If job Is Nothing Then Return

        ' Update size info
        job.SourceBytes = completion.SourceSize
        job.TotalBytes = completion.TotalSize

        job.Status = "Cancelled"
        job.LastRunTime = completion.CompletionTime
        job.LastErrorMessage = If(String.IsNullOrWhiteSpace(completion.ErrorMessage), "Cancelled by user.", completion.ErrorMessage)

        ' Log
        If job.LiveLog IsNot Nothing Then
            job.LiveLog.Add($"Final Result: {job.LastErrorMessage}")
        End If

    End Sub

    ''' <summary>
    ''' Failure resets ProgressValue and keeps the sizes from the last progress event. The
    ''' notification gets the raw, possibly blank ErrorMessage, while the job stores 'Unknown
    ''' error.' when it is blank.
    ''' </summary>
    Private Sub HandleFailedCompletion(job As BackupJob, completion As JobCompletedEvent)
        NotificationHelper.ShowJobFailure(completion.JobName, completion.ErrorMessage)

        If job Is Nothing Then Return

        job.Status = "Failed"
        job.ProgressValue = 0
        job.LastRunTime = completion.CompletionTime
        job.LastErrorMessage = If(String.IsNullOrWhiteSpace(completion.ErrorMessage), "Unknown error.", completion.ErrorMessage)

        If job.LiveLog IsNot Nothing Then
            job.LiveLog.Add($"Final Error: {job.LastErrorMessage}")
        End If

    End Sub


    ''' <summary>
    ''' Chooses one format by priority: phase-completion entries, then compression with a known
    ''' total, then current item, then message, then the phase alone. For example, Phase
    ''' 'Compression' with TotalSizeBytes 0 falls through to the item or message forms.
    ''' </summary>
    Private Function BuildProgressLogLine(progress As JobProgressEvent) As String
        Dim time As String = DateTime.Now.ToString("HH:mm:ss")
        Dim srcSize As String = LoggingProvider.FormatSize(progress.SourceSizeBytes)
        Dim totalSize As String = LoggingProvider.FormatSize(progress.TotalSizeBytes)

        If IsPhaseCompletionEntry(progress) Then
            Dim completionMessage As String = If(String.IsNullOrWhiteSpace(progress.Message), $"{progress.Phase} completed", progress.Message)
            Return $"{time} | ✓ {completionMessage}"
        End If

        If progress.Phase = "Compression" AndAlso progress.TotalSizeBytes > 0 Then
            ' Special format for compression showing totals
            Return $"{time} | [COMPRESSION] | Source: {srcSize} -> Zip: {totalSize}"
        End If

        If Not String.IsNullOrWhiteSpace(progress.CurrentItem) Then
            ' Standard "Time | Operation | Path..."
            Return $"{time} | {progress.Phase} | {progress.CurrentItem}"
        End If

        If Not String.IsNullOrWhiteSpace(progress.Message) Then
            Return $"{time} | {progress.Phase} | {progress.Message}"
        End If

        Return $"{time} | {progress.Phase}"
    End Function

    ''' <summary>
    ''' True when Phase is 'Completed' in any casing or Message ends with 'completed', as in 'Scan
    ''' completed'. A null Message counts as empty.
    ''' </summary>
    Private Function IsPhaseCompletionEntry(progress As JobProgressEvent) As Boolean
        If progress Is Nothing Then Return False

        If String.Equals(progress.Phase, "Completed", StringComparison.OrdinalIgnoreCase) Then
            Return True
        End If

        Dim msg As String = If(progress.Message, String.Empty)
        Return msg.EndsWith("completed", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Returns the bare Phase, which may be Nothing, when there is no detail text; otherwise it
    ''' returns 'Phase - detail'.
    ''' </summary>
    Private Function BuildProgressStatus(progress As JobProgressEvent) As String
        Dim detailText = ComposeProgressDetail(progress)
        If String.IsNullOrWhiteSpace(detailText) Then
            Return progress.Phase
        End If

        Return $"{progress.Phase} - {detailText}"
    End Function

    ''' <summary>
    ''' Priority is item with message in parentheses, then item alone, then message alone, else
    ''' empty. Whitespace-only values count as missing.
    ''' </summary>
    Private Function ComposeProgressDetail(progress As JobProgressEvent) As String
        If progress Is Nothing Then Return String.Empty

        If Not String.IsNullOrWhiteSpace(progress.CurrentItem) AndAlso Not String.IsNullOrWhiteSpace(progress.Message) Then
            Return $"{progress.CurrentItem} ({progress.Message})"
        End If

        If Not String.IsNullOrWhiteSpace(progress.CurrentItem) Then
            Return progress.CurrentItem
        End If

        If Not String.IsNullOrWhiteSpace(progress.Message) Then
            Return progress.Message
        End If

        Return String.Empty
    End Function
End Class
