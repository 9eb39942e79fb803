' Talks to the backup service over two local named pipes: a request pipe for commands and an
' inbound-only event pipe for pushed notifications. Each public command method builds a
' PipeCommand, usually serializing an anonymous object into its Payload string, and hands it to
' SendCommandInternal. That method opens a fresh connection, writes one JSON line, reads one JSON
' line back, and turns transport or parse errors into a failed IpcResponse. Callers then reduce
' the response to a Boolean, a string, a folder or a list. StartEventListener and
' StopEventListener run and end a background loop that feeds received lines to a shared
' BackupPipeEventProcessor; the command methods work whether or not that loop runs.
Imports System.IO
Imports System.IO.Pipes
Imports System.Text
Imports Newtonsoft.Json

Imports ElbeVex.Core

Public Class BackupPipeClient
    ''' <summary>
    ''' Every command opens its own client connection to this pipe on the local machine (".") and
    ''' disposes it after reading a single reply.
    ''' </summary>
    Private Const PipeName As String = "EliteBackupPipe"
    ''' <summary>
    ''' Used only by the event loop, and only for reading, so pushed events never mix with command
    ''' replies on the request pipe.
    ''' </summary>
    Private Const EventPipeName As String = "EliteBackupEventPipe"

    ''' <summary>
    ''' Guards StartEventListener against starting a second loop; StopEventListener clears it so a
    ''' later start can create a new token source and loop.
    ''' </summary>
    Private _eventListenerRunning As Boolean = False
    ''' <summary>
    ''' Replaced on each start. Its token is captured by that loop, so cancelling this instance
    ''' affects only the loop that was started with it.
    ''' </summary>
    Private _eventListenerStop As System.Threading.CancellationTokenSource
    ''' <summary>
    ''' Lives as long as the client, so the same processor receives events across every reconnect of
    ''' the listener.
    ''' </summary>
    Private ReadOnly _eventProcessor As New BackupPipeEventProcessor()

    ''' <summary>
    ''' Used for the request envelope and most payloads. NullValueHandling.Ignore drops properties
    ''' that are Nothing, which is why methods map blank ids and passwords to Nothing: they then
    ''' vanish from the JSON instead of being sent as empty strings.
    ''' </summary>
    Private ReadOnly _jsonSettings As New JsonSerializerSettings With {
        .DateFormatString = "yyyy-MM-ddTHH:mm:ss",
        .NullValueHandling = NullValueHandling.Ignore
    }

    Public Sub StopEventListener()
        ' Cancelling the loop's token also ends a read or connect it waits on, so a later
        ' StartEventListener never runs beside the old loop.
        _eventListenerRunning = False
        ' The null-conditional call makes a stop before any start a no-op. The token source is not
        ' disposed or cleared here; StartEventListener replaces it.
        _eventListenerStop?.Cancel()
    End Sub

    ''' <summary>
    ''' Sends the provider's enum name as a bare string payload, for example "GoogleDrive". The
    ''' overload below sends a JSON object under the same command name, so REVOKE_TOKEN arrives in
    ''' two payload shapes.
    ''' </summary>
    Public Async Function RevokeCloudTokenAsync(provider As ProviderType) As Task(Of Boolean)
        Dim cmd As New PipeCommand With {
            .Command = "REVOKE_TOKEN",
            .Payload = provider.ToString()
        }
        Dim response As IpcResponse = Await SendCommandInternal(cmd)
        Return response.Success
    End Function

    ''' <summary>
    ''' A blank or whitespace cloudAccountId becomes Nothing and, through _jsonSettings, is left
    ''' out, so the payload then holds only Provider.
    ''' </summary>
    Public Async Function RevokeCloudTokenAsync(provider As ProviderType, cloudAccountId As String) As Task(Of Boolean)
        Dim payload = New With {
            .Provider = provider,
            .CloudAccountId = If(String.IsNullOrWhiteSpace(cloudAccountId), Nothing, cloudAccountId)
        }

        Dim cmd As New PipeCommand With {
            .Command = "REVOKE_TOKEN",
            .Payload = JsonConvert.SerializeObject(payload, _jsonSettings)
        }
        Dim response As IpcResponse = Await SendCommandInternal(cmd)
        Return response.Success
    End Function

    Public Async Function SendCommandAsync(cmd As PipeCommand) As Task(Of Boolean)
        Dim response As IpcResponse = Await SendCommandInternal(cmd)
        Return response.Success
    End Function

    ''' <summary>
    ''' Returns the reply's payload on success and String.Empty on failure. A failed connection also
    ''' yields String.Empty, because SendCommandInternal turns it into a failed response.
    ''' </summary>
    Public Async Function GetCloudAuthUrlAsync(provider As ProviderType) As Task(Of String)
        Dim cmd As New PipeCommand With {
            .Command = "GET_AUTH_URL",
            .Payload = provider.ToString()
        }
        Dim response As IpcResponse = Await SendCommandInternal(cmd)
        If response.Success Then
            Return response.Payload
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Provider and code go together as one JSON object. The code is sent as given, with no blank
    ''' check, and a code of Nothing is dropped from the JSON by _jsonSettings.
    ''' </summary>
    Public Async Function SubmitCloudAuthCodeAsync(provider As ProviderType, code As String) As Task(Of Boolean)
        Dim payload = New With {
            .Provider = provider,
            .Code = code
        }

        Dim cmd As New PipeCommand With {
            .Command = "SUBMIT_AUTH_CODE",
            .Payload = JsonConvert.SerializeObject(payload, _jsonSettings)
        }
        Dim response As IpcResponse = Await SendCommandInternal(cmd)
        Return response.Success
    End Function

    ''' <summary>
    ''' Passes Nothing as the account id, which the full overload turns into a payload without
    ''' CloudAccountId.
    ''' </summary>
    Public Async Function CreateCloudFolderAsync(provider As ProviderType, folderName As String) As Task(Of CloudFolder)
        Return Await CreateCloudFolderAsync(provider, folderName, Nothing)
    End Function

    Public Async Function CreateCloudFolderAsync(provider As ProviderType,
                                                 folderName As String,
                                                 cloudAccountId As String) As Task(Of CloudFolder)
        Dim payload = New With {
            .Provider = provider,
            .FolderName = folderName,
            .CloudAccountId = If(String.IsNullOrWhiteSpace(cloudAccountId), Nothing, cloudAccountId)
        }

        Dim cmd As New PipeCommand With {
            .Command = "CREATE_FOLDER",
            .Payload = JsonConvert.SerializeObject(payload, _jsonSettings)
        }

        Dim response As IpcResponse = Await SendCommandInternal(cmd)

        ' Nothing is returned when the service fails, replies with a blank payload, or sends JSON
        ' that does not fit CloudFolder. Deserialization errors are only written to the debug
        ' output.
        If response.Success AndAlso Not String.IsNullOrWhiteSpace(response.Payload) Then
            Try
                Return JsonConvert.DeserializeObject(Of CloudFolder)(response.Payload, _jsonSettings)
            Catch ex As Exception
                Debug.WriteLine($"Failed to deserialize CloudFolder: {ex.Message}")
            End Try
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' The account id is mandatory and is checked before any pipe traffic, throwing
    ''' ArgumentException. A blank parentFolderId is dropped from the payload, so the request then
    ''' carries no parent at all.
    ''' </summary>
    Public Async Function ListOneDriveFoldersAsync(cloudAccountId As String,
                                                   parentFolderId As String) As Task(Of List(Of CloudFolder))
        If String.IsNullOrWhiteSpace(cloudAccountId) Then
            Throw New ArgumentException("Cloud account id is required.", NameOf(cloudAccountId))
        End If

        Dim payload = New With {
            .Provider = ProviderType.OneDrive,
            .CloudAccountId = cloudAccountId,
            .ParentFolderId = If(String.IsNullOrWhiteSpace(parentFolderId), Nothing, parentFolderId)
        }

        Dim cmd As New PipeCommand With {
            .Command = "LIST_ONEDRIVE_FOLDERS",
            .Payload = JsonConvert.SerializeObject(payload, _jsonSettings)
        }

        Dim response As IpcResponse = Await SendCommandInternal(cmd)
        If response.Success AndAlso Not String.IsNullOrWhiteSpace(response.Payload) Then
            Try
                Dim folders = JsonConvert.DeserializeObject(Of List(Of CloudFolder))(response.Payload, _jsonSettings)
                ' A payload of the JSON literal null deserializes to Nothing. The If turns that
                ' into an empty list, so every path that does not throw hands back a list.
                Return If(folders, New List(Of CloudFolder)())
            Catch ex As Exception
                Debug.WriteLine($"Failed to deserialize OneDrive folder list: {ex.Message}")
            End Try
        End If

        Return New List(Of CloudFolder)()
    End Function

    ''' <summary>
    ''' Both the account id and the folder name are validated up front. Only the parent may be
    ''' blank, in which case it is omitted from the payload.
    ''' </summary>
    Public Async Function CreateOneDriveFolderInParentAsync(cloudAccountId As String,
                                                            parentFolderId As String,
                                                            folderName As String) As Task(Of CloudFolder)
        If String.IsNullOrWhiteSpace(cloudAccountId) Then
            Throw New ArgumentException("Cloud account id is required.", NameOf(cloudAccountId))
        End If

        If String.IsNullOrWhiteSpace(folderName) Then
            Throw New ArgumentException("Folder name is required.", NameOf(folderName))
        End If

        Dim payload = New With {
            .Provider = ProviderType.OneDrive,
            .CloudAccountId = cloudAccountId,
            .ParentFolderId = If(String.IsNullOrWhiteSpace(parentFolderId), Nothing, parentFolderId),
            .FolderName = folderName
        }

        Dim cmd As New PipeCommand With {
            .Command = "CREATE_ONEDRIVE_FOLDER_IN_PARENT",
            .Payload = JsonConvert.SerializeObject(payload, _jsonSettings)
        }

        Dim response As IpcResponse = Await SendCommandInternal(cmd)

        If response.Success AndAlso Not String.IsNullOrWhiteSpace(response.Payload) Then
            Try
                Return JsonConvert.DeserializeObject(Of CloudFolder)(response.Payload, _jsonSettings)
            Catch ex As Exception
                Debug.WriteLine($"Failed to deserialize OneDrive folder create result: {ex.Message}")
            End Try
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Mirrors ListOneDriveFoldersAsync with the GoogleDrive provider and its own command name. The
    ''' same empty-list fallback applies on failure or bad JSON.
    ''' </summary>
    Public Async Function ListGoogleFoldersAsync(cloudAccountId As String,
                                                 parentFolderId As String) As Task(Of List(Of CloudFolder))
        If String.IsNullOrWhiteSpace(cloudAccountId) Then
            Throw New ArgumentException("Cloud account id is required.", NameOf(cloudAccountId))
        End If

        Dim payload = New With {
            .Provider = ProviderType.GoogleDrive,
            .CloudAccountId = cloudAccountId,
            .ParentFolderId = If(String.IsNullOrWhiteSpace(parentFolderId), Nothing, parentFolderId)
        }

        Dim cmd As New PipeCommand With {
            .Command = "LIST_GOOGLE_FOLDERS",
            .Payload = JsonConvert.SerializeObject(payload, _jsonSettings)
        }

        Dim response As IpcResponse = Await SendCommandInternal(cmd)
        If response.Success AndAlso Not String.IsNullOrWhiteSpace(response.Payload) Then
            Try
                Dim folders = JsonConvert.DeserializeObject(Of List(Of CloudFolder))(response.Payload, _jsonSettings)
                Return If(folders, New List(Of CloudFolder)())
            Catch ex As Exception
                Debug.WriteLine($"Failed to deserialize Google Drive folder list: {ex.Message}")
            End Try
        End If

        Return New List(Of CloudFolder)()
    End Function

    ''' <summary>
    ''' Mirrors CreateOneDriveFolderInParentAsync for Google Drive. Argument checks throw before
    ''' sending, and any failed or unreadable reply yields Nothing.
    ''' </summary>
    Public Async Function CreateGoogleFolderInParentAsync(cloudAccountId As String,
                                                          parentFolderId As String,
                                                          folderName As String) As Task(Of CloudFolder)
        If String.IsNullOrWhiteSpace(cloudAccountId) Then
            Throw New ArgumentException("Cloud account id is required.", NameOf(cloudAccountId))
        End If

        If String.IsNullOrWhiteSpace(folderName) Then
            Throw New ArgumentException("Folder name is required.", NameOf(folderName))
        End If

        Dim payload = New With {
            .Provider = ProviderType.GoogleDrive,
            .CloudAccountId = cloudAccountId,
            .ParentFolderId = If(String.IsNullOrWhiteSpace(parentFolderId), Nothing, parentFolderId),
            .FolderName = folderName
        }

        Dim cmd As New PipeCommand With {
            .Command = "CREATE_GOOGLE_FOLDER_IN_PARENT",
            .Payload = JsonConvert.SerializeObject(payload, _jsonSettings)
        }

        Dim response As IpcResponse = Await SendCommandInternal(cmd)

        If response.Success AndAlso Not String.IsNullOrWhiteSpace(response.Payload) Then
            Try
                Return JsonConvert.DeserializeObject(Of CloudFolder)(response.Payload, _jsonSettings)
            Catch ex As Exception
                Debug.WriteLine($"Failed to deserialize Google Drive folder create result: {ex.Message}")
            End Try
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' No payload is sent. Unlike the folder lists, this returns Nothing on failure or unparseable
    ''' JSON, while a reply holding an empty JSON array yields an empty list. Nothing and an empty
    ''' list therefore mean different things here.
    ''' </summary>
    Public Async Function GetJobsAsync() As Task(Of List(Of BackupJob))
        Dim cmd As New PipeCommand With {.Command = "GET_JOBS"}
        Dim response As IpcResponse = Await SendCommandInternal(cmd)

        If Not response.Success OrElse Not response.HasPayload Then Return Nothing

        Try
            ' Parsed without _jsonSettings, so its DateFormatString and null handling do not apply
            ' to this read.
            Return JsonConvert.DeserializeObject(Of List(Of BackupJob))(response.Payload)
        Catch ex As Exception
            Debug.WriteLine($"[BackupPipeClient] Failed to deserialize jobs list: {ex.Message}")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The job must already be present in MainWindow.Jobs. The service receives the id, and the
    ''' encryption details come from that in-memory copy. Every failed encryption precondition
    ''' returns False before any pipe connection is made.
    ''' </summary>
    Public Async Function RunNowAsync(jobId As Guid, Optional vssSnapshotPath As String = "") As Task(Of Boolean)
        ' ── Look up the job so we can determine encryption settings ───────
        Dim matched = MainWindow.Jobs.FirstOrDefault(Function(j) j.JobId = jobId)
        If matched Is Nothing Then
            Debug.WriteLine($"[BackupPipeClient] RunNowAsync: job {jobId} not found in MainWindow.Jobs.")
            Return False
        End If

        ' ── Determine whether and how the backup should be encrypted ──────
        Dim enableBackupEncryption As Boolean = False
        ' These defaults describe an unencrypted run. When the job has encryption off, they are
        ' sent unchanged.
        Dim archiveEncMode As BackupEncryptionMode = BackupEncryptionMode.None
        Dim archivePw As String = Nothing

        ' The archive password is decrypted here, in the client, and travels in plain form
        ' inside the RUN_JOB payload. It is set only for Aes256Zip. Otherwise it stays Nothing
        ' and is left out of the JSON.
        If matched.EnableBackupEncryption Then
            enableBackupEncryption = True

            ' Any mode other than Aes256Zip is forwarded with no password.
            archiveEncMode = matched.ArchiveEncryptionMode

            If archiveEncMode = BackupEncryptionMode.Aes256Zip Then
                ' An Aes256Zip job is refused locally in three cases: no password is stored, the
                ' stored password fails to decrypt, or it decrypts to blank text.
                If String.IsNullOrWhiteSpace(matched.ArchivePasswordEncrypted) Then
                    Debug.WriteLine($"[BackupPipeClient] RunNowAsync: job '{matched.Name}' has Aes256Zip encryption enabled but no ArchivePasswordEncrypted value.")
                    Return False
                End If

                Try
                    archivePw = EncryptionHelper.DecryptFromBase64(matched.ArchivePasswordEncrypted)
                Catch ex As Exception
                    Debug.WriteLine($"[BackupPipeClient] RunNowAsync: failed to decrypt archive password for job '{matched.Name}': {ex.Message}")
                    Return False
                End Try

                If String.IsNullOrWhiteSpace(archivePw) Then
                    Debug.WriteLine($"[BackupPipeClient] RunNowAsync: decrypted archive password for job '{matched.Name}' was empty.")
                    Return False
                End If
            End If
        End If

        ' Example: an unencrypted job run with the default vssSnapshotPath sends JobId,
        ' SourcePathOverride as an empty string, EnableBackupEncryption false and
        ' ArchiveEncryptionMode None. ArchivePassword is Nothing and is dropped. The empty
        ' override is still sent, because NullValueHandling skips only Nothing.
        Dim payload = New With {
            .JobId = jobId,
            .SourcePathOverride = vssSnapshotPath,
            .EnableBackupEncryption = enableBackupEncryption,
            .ArchiveEncryptionMode = archiveEncMode,
            .ArchivePassword = archivePw
        }

        Dim cmd As New PipeCommand With {
    .Command = "RUN_JOB",
    .Payload = JsonConvert.SerializeObject(payload, _jsonSettings)
}

        Dim response As IpcResponse = Await SendCommandInternal(cmd)
        Return response.Success
    End Function
    Public Async Function CancelJobAsync(jobId As Guid) As Task(Of Boolean)
        ' An empty Guid is rejected locally with False and no service call; DeleteJobAsync has no
        ' such check.
        If jobId = Guid.Empty Then Return False

        Dim cmd As New PipeCommand With {
            .Command = "CANCEL_JOB",
            .Payload = jobId.ToString()
        }
        Dim response As IpcResponse = Await SendCommandInternal(cmd)
        Return response.Success
    End Function

    Public Async Function RestoreArchiveAsync(archivePath As String,
                                              destinationDirectory As String,
                                              Optional archivePassword As String = Nothing) As Task(Of Boolean)
        ' Both paths are required and are checked before connecting. A blank password becomes
        ' Nothing and is omitted, which is the same as giving no password.
        If String.IsNullOrWhiteSpace(archivePath) Then
            Throw New ArgumentException("Archive path is required.", NameOf(archivePath))
        End If

        If String.IsNullOrWhiteSpace(destinationDirectory) Then
            Throw New ArgumentException("Destination directory is required.", NameOf(destinationDirectory))
        End If

        Dim payload = New With {
            .ArchivePath = archivePath,
            .DestinationDirectory = destinationDirectory,
            .ArchivePassword = If(String.IsNullOrWhiteSpace(archivePassword), Nothing, archivePassword)
        }

        Dim cmd As New PipeCommand With {
            .Command = "RESTORE_ARCHIVE",
            .Payload = JsonConvert.SerializeObject(payload, _jsonSettings)
        }

        Dim response As IpcResponse = Await SendCommandInternal(cmd)
        Return response.Success
    End Function

    ''' <summary>
    ''' This changes CloudProvider on the caller's own job object before sending, so the caller sees
    ''' the rewritten label afterwards. The job is serialized without _jsonSettings, so its Nothing
    ''' properties go out as JSON nulls.
    ''' </summary>
    Public Async Function SaveJobAsync(job As BackupJob) As Task(Of Boolean)
        ' Ensure the CloudProvider display string is canonical before the job
        ' crosses the process boundary to the service.
        If job.ProviderType = ProviderType.LocalNetwork Then
            job.CloudProvider = "Local / External Storage"
        Else
            ' Every other provider gets its enum name; for example, ProviderType.OneDrive becomes
            ' "OneDrive".
            job.CloudProvider = job.ProviderType.ToString()
        End If

        Dim cmd As New PipeCommand With {
            .Command = "SAVE_JOB",
            .Payload = JsonConvert.SerializeObject(job)
        }
        Dim response As IpcResponse = Await SendCommandInternal(cmd)
        Return response.Success
    End Function

    ''' <summary>
    ''' Sends the id in its plain string form, with no local check for Guid.Empty.
    ''' </summary>
    Public Async Function DeleteJobAsync(jobId As Guid) As Task(Of Boolean)
        Dim cmd As New PipeCommand With {
            .Command = "DELETE_JOB",
            .Payload = jobId.ToString()
        }
        Dim response As IpcResponse = Await SendCommandInternal(cmd)
        Return response.Success
    End Function

    ''' <summary>
    ''' Each call opens a new connection, so commands share no stream and no session state. The
    ''' exchange is one UTF-8 JSON line out, ended by a newline, and one line back. Failures come
    ''' back as IpcResponse objects whose Message is user-facing text, rather than as thrown
    ''' exceptions.
    ''' </summary>
    Private Async Function SendCommandInternal(cmd As PipeCommand) As Task(Of IpcResponse)
        Try
            Using pipe As New NamedPipeClientStream(".", PipeName, PipeDirection.InOut, PipeOptions.Asynchronous)
                ' The 5000 ms limit bounds only the connect. The write and the reply read have no
                ' timeout, so a connected service that never answers keeps this call waiting.
                Await pipe.ConnectAsync(5000)

                ' The whole command is serialized here. A Payload that already holds JSON
                ' therefore travels as an escaped string inside this outer object, and the
                ' receiver must parse it a second time.
                Dim json As String = JsonConvert.SerializeObject(cmd, _jsonSettings)
                ' The trailing newline marks the end of the request line, matching the single
                ' ReadLineAsync used for the reply.
                Dim buffer() As Byte = Encoding.UTF8.GetBytes(json & Environment.NewLine)
                Await pipe.WriteAsync(buffer, 0, buffer.Length)
                Await pipe.FlushAsync()

                ' leaveOpen is True, so disposing the reader leaves the pipe to its own Using
                ' block. The buffer is 1024 bytes, and byte order marks are not detected.
                Using reader As New StreamReader(pipe, Encoding.UTF8, False, 1024, True)
                    Dim responseJson As String = Await reader.ReadLineAsync()

                    ' A blank line, or end of stream where ReadLineAsync yields Nothing, becomes a
                    ' failed response instead of a parse attempt.
                    If String.IsNullOrWhiteSpace(responseJson) Then
                        Debug.WriteLine($"[BackupPipeClient] Empty response for command '{cmd.Command}'.")
                        Return New IpcResponse With {
                            .Success = False,
                            .Message = "Empty service response."
                        }
                    End If

                    Return JsonConvert.DeserializeObject(Of IpcResponse)(responseJson, _jsonSettings)
                End Using
            End Using
        Catch ex As TimeoutException
            ' ConnectAsync raises TimeoutException when no server accepts the connection within 5
            ' seconds.
            Debug.WriteLine($"[BackupPipeClient] Timed out connecting to service for command '{cmd.Command}': {ex.Message}")
            Return New IpcResponse With {
                .Success = False,
                .Message = "Could not connect to the ElbeVex service. Please ensure it is running and try again."
            }
        Catch ex As JsonException
            ' A reply that is not valid JSON for IpcResponse lands here.
            Debug.WriteLine($"[BackupPipeClient] Failed to parse service response for command '{cmd.Command}': {ex.Message}")
            Return New IpcResponse With {
                .Success = False,
                .Message = "Received an unexpected response from the ElbeVex service."
            }
        Catch ex As Exception
            ' Any other error, such as a broken pipe during the write or read, is reported as a
            ' generic communication failure.
            Debug.WriteLine($"[BackupPipeClient] Communication failure for command '{cmd.Command}': {ex.GetType().Name}: {ex.Message}")
            Return New IpcResponse With {
                .Success = False,
                .Message = "Service communication failure. Please ensure the ElbeVex service is running."
            }
        End Try
    End Function

    ''' <summary>
    ''' Sends the fixed string "Refresh" with no account id. The overload below names the account in
    ''' a JSON object, and both use the same command name.
    ''' </summary>
    Public Async Function RefreshOneDriveTokenAsync() As Task(Of Boolean)
        Dim cmd As New PipeCommand With {
            .Command = "REFRESH_ONEDRIVE_TOKEN",
            .Payload = "Refresh"
        }
        Dim response As IpcResponse = Await SendCommandInternal(cmd)
        Return response.Success
    End Function

    ''' <summary>
    ''' A blank account id throws before sending, unlike the parameterless overload.
    ''' </summary>
    Public Async Function RefreshOneDriveTokenAsync(cloudAccountId As String) As Task(Of Boolean)
        If String.IsNullOrWhiteSpace(cloudAccountId) Then
            Throw New ArgumentException("Cloud account id is required.", NameOf(cloudAccountId))
        End If

        Dim payload = New With {
            .Provider = ProviderType.OneDrive,
            .CloudAccountId = cloudAccountId
        }

        Dim cmd As New PipeCommand With {
            .Command = "REFRESH_ONEDRIVE_TOKEN",
            .Payload = JsonConvert.SerializeObject(payload, _jsonSettings)
        }

        Dim response As IpcResponse = Await SendCommandInternal(cmd)
        Return response.Success
    End Function

    ''' <summary>
    ''' Returns at once. The loop runs on the thread pool, and its task is not kept, so its
    ''' completion and faults go unobserved. Call StopEventListener to end it.
    ''' </summary>
    Public Sub StartEventListener()
        If _eventListenerRunning Then Return
        _eventListenerRunning = True
        ' A fresh source on each start means a token cancelled by an earlier stop does not end
        ' this new loop.
        _eventListenerStop = New System.Threading.CancellationTokenSource()
        Dim stopToken = _eventListenerStop.Token

        ' The listener runs as a background loop and reconnects until its token is cancelled.
        ' Errors are caught inside the loop, so a dropped or missing event pipe only ends one
        ' pass.
        Task.Run(Async Function()
                     While Not stopToken.IsCancellationRequested
                         Try
                             Using pipe As New NamedPipeClientStream(".", EventPipeName, PipeDirection.In, PipeOptions.Asynchronous)
                                 ' A connect timeout or a cancellation throws, is caught below,
                                 ' and leads to the pause and another attempt while the token is
                                 ' still live.
                                 Await pipe.ConnectAsync(5000, stopToken)

                                 Using reader As New StreamReader(pipe, Encoding.UTF8)
                                     ' ReadLineAsync waits until a line arrives or the token
                                     ' is cancelled.
                                     While pipe.IsConnected AndAlso Not stopToken.IsCancellationRequested
                                         ' Runs on a thread-pool thread, so ProcessIncomingEvent
                                         ' is called off the UI thread, one line at a time and in
                                         ' arrival order.
                                         Dim msg As String = Await reader.ReadLineAsync(stopToken)
                                         If Not String.IsNullOrWhiteSpace(msg) Then
                                             _eventProcessor.ProcessIncomingEvent(msg)
                                         End If
                                     End While
                                 End Using
                             End Using
                         Catch ex As Exception
                             ' Disconnects, connect timeouts, cancellation and exceptions thrown
                             ' by ProcessIncomingEvent all end here, and each one ends the current
                             ' connection.
                             Debug.WriteLine("[BackupPipeClient] Event Listener Disconnected: " & ex.Message)
                         End Try
                         ' With the service down, each cycle spends up to 5 seconds in
                         ' ConnectAsync plus this 3-second pause, so an attempt happens about
                         ' every 8 seconds. The pause does not observe the token, so after a stop
                         ' the loop exits only once the pause ends and the While condition is
                         ' checked again.
                         Await Task.Delay(3000)
                     End While
                 End Function)
    End Sub

End Class
