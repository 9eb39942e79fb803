Imports System.IO
Imports System.IO.Pipes
Imports System.Text
Imports System.Threading
Imports ElbeVex.Core
Imports Newtonsoft.Json
Imports Xunit

''' <summary>
''' The real Service process (Program.Main) on the shared data folder, with the licence trial the
''' App's LicenseService.StartTrial writes.
''' </summary>
Public NotInheritable Class PipeServiceProcess
    Implements IDisposable

    ''' <summary>
    ''' The same data folder LicenseFilesKept guards; session logs the Service writes there are
    ''' removed in Dispose.
    ''' </summary>
    Public Shared ReadOnly DataFolder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "ElbeVex")
    ''' <summary>
    ''' A fresh folder per fixture holds the sources and the destination, and is deleted recursively
    ''' in Dispose.
    ''' </summary>
    Public ReadOnly WorkFolder As String = Path.Combine(Path.GetTempPath(), "elbevex-apppipe-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Client As New BackupPipeClient()
    Public ReadOnly SavedJobs As New List(Of BackupJob)
    Private ReadOnly _service As Process
    ''' <summary>
    ''' As a field initializer this runs before Sub New, so the existing licence files are saved and
    ''' removed before StartTrial writes a new trial.
    ''' </summary>
    Private ReadOnly _licenseFiles As New LicenseFilesKept()

    Public Sub New()
        Directory.CreateDirectory(WorkFolder)
        Call New LicenseService().StartTrial()
        ' Failure reports go by mail: the Service inherits these and mails nowhere (nothing listens on port 9).
        Environment.SetEnvironmentVariable("ELBEVEX_SMTP_HOST", "127.0.0.1")
        Environment.SetEnvironmentVariable("ELBEVEX_SMTP_PORT", "9")
        ' The Service assembly is found through a type it defines and run as dotnet with its path,
        ' with stdout and stderr redirected.
        Dim start As New ProcessStartInfo("dotnet", """" & GetType(Global.ElbeVex.Service.BackupPipeServer).Assembly.Location & """") With {
            .RedirectStandardOutput = True, .RedirectStandardError = True}
        _service = Process.Start(start)
        ' Redirected output must be read, or the child can block once a pipe buffer fills; these
        ' asynchronous reads drain both streams.
        _service.BeginOutputReadLine()
        _service.BeginErrorReadLine()

        Dim waited = Stopwatch.StartNew()
        ' A Nothing job list counts as no answer yet. Result blocks because a constructor cannot
        ' await, and the loop polls every 200 ms, failing after 30 s or once the process has
        ' exited.
        While Client.GetJobsAsync().Result Is Nothing
            Assert.True(waited.Elapsed < TimeSpan.FromSeconds(30) AndAlso Not _service.HasExited, "The Service did not answer GET_JOBS.")
            Thread.Sleep(200)
        End While
    End Sub

    ''' <summary>A local job as the wizard saves it: sources, destination folder, no compression.</summary>
    Public Function SaveLocalJob(ParamArray sources As String()) As BackupJob
        ' A random 8-character suffix keeps job names unique, which also keeps Dispose's
        ' session-log pattern from matching another job.
        Dim job As New BackupJob With {
            .JobId = Guid.NewGuid(), .Name = "AppPipe-" & Guid.NewGuid().ToString("N").Substring(0, 8), .Status = "Idle", .IsEnabled = True,
            .ProviderType = ProviderType.LocalNetwork, .LocalFolderPath = Path.Combine(WorkFolder, "dest"),
            .SourcePaths = sources.ToList(), .CompressionMode = BackupCompressionMode.None, .RetentionDays = 7}
        Assert.True(Client.SaveJobAsync(job).Result)
        SavedJobs.Add(job)
        Return job
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Jobs are deleted while the Service still runs, since deletion goes through the pipe
        ' client; Kill comes only afterwards.
        For Each job In SavedJobs
            Client.DeleteJobAsync(job.JobId).Wait()
            Dim sessions = Path.Combine(DataFolder, "BackupSessions")
            ' Session logs are matched by "*_" plus the job name, and a missing BackupSessions
            ' folder yields an empty list instead of an exception.
            For Each sessionLog In If(Directory.Exists(sessions), Directory.GetFiles(sessions, "*_" & job.Name & "*.txt"), Array.Empty(Of String)())
                File.Delete(sessionLog)
            Next
        Next
        ' Kill(True) ends the whole process tree, and WaitForExit waits for it before the licence
        ' files are restored and the work folder deleted.
        _service.Kill(True)
        _service.WaitForExit()
        _licenseFiles.Dispose()
        Directory.Delete(WorkFolder, True)
    End Sub
End Class

''' <summary>Reads the event pipe as BackupPipeClient.StartEventListener does and keeps every message.</summary>
Friend NotInheritable Class EventPipeReader
    Implements IDisposable

    ''' <summary>
    ''' The tests also serialize RUN_JOB payloads and parse events with these settings, so null
    ''' properties are left out everywhere.
    ''' </summary>
    Public Shared ReadOnly Settings As New JsonSerializerSettings With {.DateFormatString = "yyyy-MM-ddTHH:mm:ss", .NullValueHandling = NullValueHandling.Ignore}
    Private ReadOnly _pipe As New NamedPipeClientStream(".", "EliteBackupEventPipe", PipeDirection.In, PipeOptions.Asynchronous)
    Private ReadOnly _messages As New List(Of IpcResponse)

    Public Sub New()
        ' Connect waits up to 5 seconds and throws if no server accepts.
        _pipe.Connect(5000)
        ' Runs in the background, reading one JSON IpcResponse per line until ReadLineAsync
        ' returns Nothing at end of stream.
        Task.Run(Async Function()
                     Using reader As New StreamReader(_pipe, Encoding.UTF8)
                         Dim line As String = Await reader.ReadLineAsync()
                         While line IsNot Nothing
                             ' The list is locked because WaitForAsync reads it from the test's
                             ' thread while this task appends.
                             SyncLock _messages
                                 _messages.Add(JsonConvert.DeserializeObject(Of IpcResponse)(line, Settings))
                             End SyncLock
                             line = Await reader.ReadLineAsync()
                         End While
                     End Using
                 End Function)
    End Sub

    ''' <summary>Waits up to 60 s for a message of this kind ("PROGRESS"/"COMPLETED") for the job; returns the job's messages so far.</summary>
    Public Async Function WaitForAsync(jobId As Guid, kind As String) As Task(Of List(Of IpcResponse))
        Dim waited = Stopwatch.StartNew()
        Do
            Dim ofJob As List(Of IpcResponse)
            SyncLock _messages
                ' Every payload, PROGRESS or COMPLETED, is parsed as JobProgressEvent only to read
                ' its JobId, so both event kinds must carry that field.
                ofJob = _messages.Where(Function(m) m.HasPayload AndAlso JsonConvert.DeserializeObject(Of JobProgressEvent)(m.Payload, Settings).JobId = jobId).ToList()
            End SyncLock
            ' Once one message of the kind is present, all of the job's messages so far are
            ' returned, not just that kind.
            If ofJob.Any(Function(m) m.Message = kind) Then Return ofJob
            ' Checked every 100 ms, and after 60 s the assert fails the test with the job and kind
            ' in its text.
            Assert.True(waited.Elapsed < TimeSpan.FromSeconds(60), $"No {kind} event for job {jobId}.")
            Await Task.Delay(100)
        Loop
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        _pipe.Dispose()
    End Sub
End Class

''' <summary>
''' The App's BackupPipeClient against the real Service pipe server. RunNowAsync and
''' BackupPipeEventProcessor reach MainWindow.Jobs and Application.Current.Dispatcher (WPF, which
''' cannot load here): RUN_JOB goes out through SendCommandAsync with RunNowAsync's payload, and the
''' events are applied through the part of the processor that needs no WPF, the snapshot store.
''' </summary>
<Collection("ServiceHost")>
Public Class PipeClientTests
    Implements IClassFixture(Of PipeServiceProcess)

    ''' <summary>
    ''' IClassFixture gives one host per test class, so all tests here share a single Service
    ''' process and its work folder.
    ''' </summary>
    Private ReadOnly _host As PipeServiceProcess

    Public Sub New(host As PipeServiceProcess)
        _host = host
    End Sub

    ''' <summary>
    ''' Each call makes a named folder holding notes.txt with "backed up", which the run test later
    ''' finds in the destination.
    ''' </summary>
    Private Function MakeSource(name As String, Optional sparseBytes As Long = 0) As String
        Dim folder = Path.Combine(_host.WorkFolder, name)
        Directory.CreateDirectory(folder)
        File.WriteAllText(Path.Combine(folder, "notes.txt"), "backed up")
        If sparseBytes > 0 Then
            ' SetLength sizes big.bin without this code writing its bytes; the cancel test passes
            ' 1L << 30, which is 1,073,741,824 bytes.
            Using big = File.Create(Path.Combine(folder, "big.bin"))
                big.SetLength(sparseBytes)
            End Using
        End If
        Return folder
    End Function

    ''' <summary>RUN_JOB with the payload RunNowAsync builds for an unencrypted job (BackupPipeClient.vb:325-336).</summary>
    Private Function RunAsync(job As BackupJob) As Task(Of Boolean)
        ' CStr(Nothing) types the property as String, and with NullValueHandling.Ignore the null
        ' ArchivePassword is left out of the JSON.
        Dim payload = New With {.JobId = job.JobId, .SourcePathOverride = "", .EnableBackupEncryption = False, .ArchiveEncryptionMode = BackupEncryptionMode.None, .ArchivePassword = CStr(Nothing)}
        ' Only whether the command was accepted comes back; the run's outcome arrives later as
        ' events.
        Return _host.Client.SendCommandAsync(New PipeCommand With {.Command = "RUN_JOB", .Payload = JsonConvert.SerializeObject(payload, EventPipeReader.Settings)})
    End Function

    ''' <summary>What BackupPipeEventProcessor hands to the snapshot store for each event (BackupPipeEventProcessor.vb:64, 120).</summary>
    Private Shared Function ApplyAsTheApp(messages As List(Of IpcResponse), job As BackupJob) As BackupProgressSnapshot
        Dim snapshot = BackupProgressSnapshotStore.Instance.GetOrCreate(job)
        ' Messages are replayed in arrival order: PROGRESS goes to ApplyProgress, COMPLETED to
        ' ApplyCompletion, and any other kind is skipped.
        For Each message In messages
            If message.Message = "PROGRESS" Then
                BackupProgressSnapshotStore.Instance.ApplyProgress(JsonConvert.DeserializeObject(Of JobProgressEvent)(message.Payload, EventPipeReader.Settings), job)
            ElseIf message.Message = "COMPLETED" Then
                BackupProgressSnapshotStore.Instance.ApplyCompletion(JsonConvert.DeserializeObject(Of JobCompletedEvent)(message.Payload, EventPipeReader.Settings), job)
            End If
        Next
        Return snapshot
    End Function

    Private Async Function ServiceCopyOf(job As BackupJob) As Task(Of BackupJob)
        ' Single throws unless the Service lists exactly one job with this ID.
        Return (Await _host.Client.GetJobsAsync()).Single(Function(j) j.JobId = job.JobId)
    End Function

    <Fact>
    Public Async Function SaveJob_ThenGetJobs_ShowsTheJob() As Task
        Dim job = _host.SaveLocalJob(MakeSource("save"))

        Dim listed = Await ServiceCopyOf(job)
        ' A LocalNetwork job is listed with the provider label "Local / External Storage"; the
        ' tuple compares all three values in one assert.
        Assert.Equal((job.Name, "Local / External Storage", job.LocalFolderPath), (listed.Name, listed.CloudProvider, listed.LocalFolderPath))
        Assert.Equal(job.SourcePaths, listed.SourcePaths)
    End Function

    <Fact>
    Public Async Function RunJob_CopiesTheSourceAndEndsAsSuccessInTheApp() As Task
        ' The reader is connected before the run starts, so the run's events are captured from the
        ' first one.
        Using events As New EventPipeReader()
            Dim job = _host.SaveLocalJob(MakeSource("run"))

            Assert.True(Await RunAsync(job))
            Dim messages = Await events.WaitForAsync(job.JobId, "COMPLETED")

            ' The job's last message is taken as the completion, since WaitForAsync returned once
            ' COMPLETED was present.
            Dim completion = JsonConvert.DeserializeObject(Of JobCompletedEvent)(messages.Last().Payload, EventPipeReader.Settings)
            Assert.True(completion.IsSuccess, completion.ErrorMessage)
            ' The run window knows success only from this live-log line (ManualRunProgressWindow.xaml.vb:62-77).
            Dim lastProgress = JsonConvert.DeserializeObject(Of JobProgressEvent)(messages.Last(Function(m) m.Message = "PROGRESS").Payload)
            Assert.Equal(("Completed", 100, "Backup completed successfully", True), (lastProgress.Phase, lastProgress.Percent, lastProgress.Message, lastProgress.AppendToLiveLog))
            Dim snapshot = ApplyAsTheApp(messages, job)
            ' Replaying the events moves the display to 100 and leaves the final progress message
            ' as CurrentOperation.
            Assert.Equal((100.0, "Backup completed successfully"), (job.DisplayProgressValue, snapshot.CurrentOperation))
            Assert.Equal("Success", (Await ServiceCopyOf(job)).Status)
            ' The copy may sit in a subfolder of the destination, so all levels are searched and
            ' exactly one match is required.
            Dim copied = Directory.GetFiles(job.LocalFolderPath, "notes.txt", SearchOption.AllDirectories).Single()
            Assert.Equal("backed up", File.ReadAllText(copied))
        End Using
    End Function

    <Fact>
    Public Async Function CancelJob_DuringARun_EndsCancelled() As Task
        Using events As New EventPipeReader()
            Dim job = _host.SaveLocalJob(MakeSource("cancel", 1L << 30))

            ' Cancel is sent only after the first PROGRESS event, so it reaches a run already in
            ' progress.
            Assert.True(Await RunAsync(job))
            Await events.WaitForAsync(job.JobId, "PROGRESS")
            Assert.True(Await _host.Client.CancelJobAsync(job.JobId))
            Dim messages = Await events.WaitForAsync(job.JobId, "COMPLETED")

            Assert.True(JsonConvert.DeserializeObject(Of JobCompletedEvent)(messages.Last().Payload, EventPipeReader.Settings).IsCancelled)
            Dim snapshot = ApplyAsTheApp(messages, job)
            ' A cancelled completion resets the display to 0, as a failed one does, with the
            ' cancel message as CurrentOperation.
            Assert.Equal((0.0, "Backup cancelled by user"), (job.DisplayProgressValue, snapshot.CurrentOperation))
            Assert.Equal("Cancelled", (Await ServiceCopyOf(job)).Status)
        End Using
    End Function
End Class
