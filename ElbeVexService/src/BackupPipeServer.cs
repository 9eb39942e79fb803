/*
 * Carries requests and events between the App and the service over two named pipes. ExecuteAsync
 * runs three loops together. Two accept loops, one per pipe, hand each connection to its own task.
 * A pump reads the orchestrator's progress and completion channels and fans every event out to the
 * event clients. A command connection reads one JSON line, passes it to the command handler and
 * writes one JSON reply line. Each event client registers a bounded queue in the shared
 * _eventClients dictionary, and Broadcast pushes serialized lines into every queue.
 */
using System;
using System.Collections.Concurrent;
using System.IO;
using System.IO.Pipes;
using System.Runtime.Versioning;
using System.Security.AccessControl;
using System.Security.Principal;
using System.Text;
using System.Threading;
using System.Threading.Channels;
using System.Threading.Tasks;
using ElbeVex.Core;
using Microsoft.Extensions.Hosting;
using Microsoft.Extensions.Logging;
using Newtonsoft.Json;

namespace ElbeVex.Service
{
    /// <summary>
    /// The App's link to the service. Command pipe: one request line and one reply line per
    /// connection, several connections at a time. Event pipe: every progress and completion event
    /// of the orchestrator goes as one line to each connected client.
    /// </summary>
    [SupportedOSPlatform("windows")]
    public class BackupPipeServer : BackgroundService
    {
        public const string CommandPipeName = "EliteBackupPipe";
        public const string EventPipeName = "EliteBackupEventPipe";

        // A client whose queue fills up is dropped; it reconnects and the App resyncs with GET_JOBS.
        private const int EventClientQueueCapacity = 1024;

        /// <summary>The settings the App's pipe client reads and writes with.</summary>
        internal static readonly JsonSerializerSettings JsonSettings = new JsonSerializerSettings
        {
            DateFormatString = "yyyy-MM-ddTHH:mm:ss",
            NullValueHandling = NullValueHandling.Ignore
        };

        private static readonly UTF8Encoding Utf8NoBom = new UTF8Encoding(false);

        private readonly ILogger<BackupPipeServer> _logger;
        private readonly BackupPipeCommandHandler _commandHandler;
        private readonly BackupOrchestrator _orchestrator;
        /// <summary>
        /// Per-connection event queues keyed by an id made when the client connects.
        /// ServeEventClientAsync adds and removes its own entry, while Broadcast writes to every
        /// entry and may remove any of them, from the pump's thread.
        /// </summary>
        private readonly ConcurrentDictionary<Guid, Channel<string>> _eventClients = new();

        public BackupPipeServer(
            ILogger<BackupPipeServer> logger,
            BackupPipeCommandHandler commandHandler,
            BackupOrchestrator orchestrator)
        {
            _logger = logger ?? throw new ArgumentNullException(nameof(logger));
            _commandHandler = commandHandler ?? throw new ArgumentNullException(nameof(commandHandler));
            _orchestrator = orchestrator ?? throw new ArgumentNullException(nameof(orchestrator));
        }

        /// <summary>
        /// The returned task ends when all three loops have ended; each loop leaves once
        /// stoppingToken is cancelled.
        /// </summary>
        protected override Task ExecuteAsync(CancellationToken stoppingToken)
        {
            _logger.LogInformation("Pipe server listening on {CommandPipe} and {EventPipe}.", CommandPipeName, EventPipeName);
            return Task.WhenAll(
                AcceptLoopAsync(CommandPipeName, PipeDirection.InOut, HandleCommandConnectionAsync, stoppingToken),
                AcceptLoopAsync(EventPipeName, PipeDirection.Out, ServeEventClientAsync, stoppingToken),
                PumpEventsAsync(stoppingToken));
        }

        private async Task AcceptLoopAsync(
            string pipeName,
            PipeDirection direction,
            Func<NamedPipeServerStream, CancellationToken, Task> serve,
            CancellationToken stoppingToken)
        {
            while (!stoppingToken.IsCancellationRequested)
            {
                NamedPipeServerStream? pipe = null;
                try
                {
                    // A new server instance is made for every connection.
                    // MaxAllowedServerInstances lets connected instances stay open while this one
                    // waits for the next client.
                    pipe = CreatePipe(pipeName, direction);
                    await pipe.WaitForConnectionAsync(stoppingToken);

                    // The connection is served on its own so the next instance listens at once.
                    var connected = pipe;
                    // Clearing the local hands ownership to the serving task, so the finally below
                    // does not dispose a connected stream. A failure before this point disposes
                    // the unconnected instance instead.
                    pipe = null;
                    // The task is not awaited, so the loop returns to CreatePipe straight away.
                    // CancellationToken.None lets the task start even while stopping, so the
                    // handed-over pipe is still disposed by its handler.
                    _ = Task.Run(() => serve(connected, stoppingToken), CancellationToken.None);
                }
                catch (OperationCanceledException) when (stoppingToken.IsCancellationRequested)
                {
                    break;
                }
                catch (Exception ex)
                {
                    _logger.LogError(ex, "Pipe {PipeName} could not accept a connection.", pipeName);
                    // The one-second pause keeps a repeating creation or accept error from
                    // spinning the loop. A cancellation during the pause also ends the loop.
                    try { await Task.Delay(TimeSpan.FromSeconds(1), stoppingToken); }
                    catch (OperationCanceledException) { break; }
                }
                finally
                {
                    pipe?.Dispose();
                }
            }
        }

        private async Task HandleCommandConnectionAsync(NamedPipeServerStream pipe, CancellationToken stoppingToken)
        {
            using (pipe)
            {
                try
                {
                    // The client keeps its end open while it waits, so the request ends at the line break.
                    string? line;
                    // leaveOpen keeps disposing the reader from closing the pipe before the reply
                    // is written. Bytes the reader buffered past the first line are discarded with
                    // it.
                    using (var reader = new StreamReader(pipe, Encoding.UTF8, false, 1024, leaveOpen: true))
                    {
                        line = await reader.ReadLineAsync(stoppingToken);
                    }

                    // A client that closes without sending, or that sends a blank line, gets no
                    // reply; the using then closes the connection.
                    if (string.IsNullOrWhiteSpace(line))
                        return;

                    IpcResponse response;
                    try
                    {
                        // Only malformed JSON becomes a failure reply. An exception from the
                        // handler goes to the outer catch, and the client gets no reply line at
                        // all.
                        response = await _commandHandler.HandleAsync(JsonConvert.DeserializeObject<PipeCommand>(line, JsonSettings));
                    }
                    catch (JsonException ex)
                    {
                        response = new IpcResponse { Success = false, Message = "The command could not be read: " + ex.Message };
                    }

                    // The trailing newline ends the reply line the client reads.
                    byte[] reply = Utf8NoBom.GetBytes(JsonConvert.SerializeObject(response, JsonSettings) + Environment.NewLine);
                    await pipe.WriteAsync(reply, stoppingToken);
                    await pipe.FlushAsync(stoppingToken);
                    // WaitForPipeDrain blocks until the client has read every reply byte, so
                    // disposing the pipe right after does not drop an unread reply. The method is
                    // Windows-only, hence the check.
                    if (OperatingSystem.IsWindows())
                        pipe.WaitForPipeDrain();
                }
                catch (OperationCanceledException) when (stoppingToken.IsCancellationRequested)
                {
                }
                catch (Exception ex)
                {
                    _logger.LogWarning(ex, "Command pipe connection ended with an error.");
                }
            }
        }

        private async Task ServeEventClientAsync(NamedPipeServerStream pipe, CancellationToken stoppingToken)
        {
            var clientId = Guid.NewGuid();
            // With the default full mode, TryWrite returns false once 1024 lines are waiting,
            // which Broadcast treats as a client that stopped reading. This loop is the queue's
            // one reader.
            var queue = Channel.CreateBounded<string>(new BoundedChannelOptions(EventClientQueueCapacity) { SingleReader = true });
            // Registration comes before the write loop so events broadcast from this point on are
            // queued for the client.
            _eventClients[clientId] = queue;
            try
            {
                using (pipe)
                {
                    // The loop ends when Broadcast completes this queue's writer. Leaving the
                    // using then disposes the pipe and disconnects the client.
                    await foreach (var line in queue.Reader.ReadAllAsync(stoppingToken))
                    {
                        await pipe.WriteAsync(Utf8NoBom.GetBytes(line + Environment.NewLine), stoppingToken);
                        await pipe.FlushAsync(stoppingToken);
                    }
                }
            }
            catch (OperationCanceledException) when (stoppingToken.IsCancellationRequested)
            {
            }
            catch (Exception ex) when (ex is IOException || ex is ObjectDisposedException)
            {
                // The client went away; it reconnects on its own.
            }
            finally
            {
                // If Broadcast already removed the entry, this removal does nothing.
                _eventClients.TryRemove(clientId, out _);
            }
        }

        /// <summary>
        /// The only reader of the orchestrator's event channels, running whether or not a client
        /// is connected.
        /// </summary>
        private async Task PumpEventsAsync(CancellationToken stoppingToken)
        {
            // A wait that has not finished is kept for the next pass instead of being started
            // again; only a completed wait is replaced.
            Task<bool>? progressAvailable = null;
            Task<bool>? completionAvailable = null;

            while (!stoppingToken.IsCancellationRequested)
            {
                progressAvailable ??= _orchestrator.WaitForProgressAvailableAsync(stoppingToken);
                completionAvailable ??= _orchestrator.WaitForCompletionAvailableAsync(stoppingToken);
                await Task.WhenAny(progressAvailable, completionAvailable);
                if (progressAvailable.IsCompleted) progressAvailable = null;
                if (completionAvailable.IsCompleted) completionAvailable = null;

                // A completion is taken before the progress is drained: the engine publishes a run's
                // last progress before it signals completion, so that progress goes out first.
                while (true)
                {
                    // Example: progress P1 and P2 are queued, then completion C1. The first pass
                    // reads C1, sends P1 and P2, then C1. The next pass finds no completion,
                    // drains any later progress and breaks back to waiting.
                    bool hasCompletion = _orchestrator.TryReadNextCompletion(out var completionEvent);
                    while (_orchestrator.TryReadNextProgress(out var progressEvent))
                        Broadcast("PROGRESS", progressEvent);

                    if (!hasCompletion)
                        break;
                    Broadcast("COMPLETED", completionEvent);
                }
            }
        }

        /// <summary>
        /// The payload is serialized into a JSON string and placed inside the IpcResponse envelope,
        /// with the event kind as Message. The envelope is built once and the same line goes to
        /// every client.
        /// </summary>
        private void Broadcast(string eventKind, object payload)
        {
            string line = JsonConvert.SerializeObject(new IpcResponse
            {
                Success = true,
                Message = eventKind,
                Payload = JsonConvert.SerializeObject(payload, JsonSettings)
            }, JsonSettings);

            // Enumerating a ConcurrentDictionary while entries are removed does not throw. A
            // client that registers during this loop may or may not get this event.
            foreach (var client in _eventClients)
            {
                if (!client.Value.Writer.TryWrite(line))
                {
                    _logger.LogWarning("Event pipe client is not reading; it is disconnected.");
                    // Completing the writer ends that client's read loop, which then closes its
                    // pipe.
                    client.Value.Writer.TryComplete();
                    _eventClients.TryRemove(client.Key, out _);
                }
            }
        }

        private static NamedPipeServerStream CreatePipe(string pipeName, PipeDirection direction)
        {
            if (OperatingSystem.IsWindows())
            {
                return NamedPipeServerStreamAcl.Create(
                    pipeName,
                    direction,
                    NamedPipeServerStream.MaxAllowedServerInstances,
                    PipeTransmissionMode.Byte,
                    PipeOptions.Asynchronous,
                    0,
                    0,
                    CreatePipeSecurity());
            }

            // Elsewhere the pipe is a Unix domain socket, which takes no Windows ACL.
            return new NamedPipeServerStream(
                pipeName,
                direction,
                NamedPipeServerStream.MaxAllowedServerInstances,
                PipeTransmissionMode.Byte,
                PipeOptions.Asynchronous);
        }

        /// <summary>
        /// The service runs as LocalSystem and the App as the signed-in user, who must be able to
        /// read and write the pipe but not create instances of it.
        /// </summary>
        private static PipeSecurity CreatePipeSecurity()
        {
            // ReadWrite for Builtin Users leaves out the right to create new pipe instances.
            // Interactive users can therefore connect but cannot serve under this name, while
            // LocalSystem and Administrators keep full control.
            var security = new PipeSecurity();
            security.AddAccessRule(new PipeAccessRule(new SecurityIdentifier(WellKnownSidType.LocalSystemSid, null), PipeAccessRights.FullControl, AccessControlType.Allow));
            security.AddAccessRule(new PipeAccessRule(new SecurityIdentifier(WellKnownSidType.BuiltinAdministratorsSid, null), PipeAccessRights.FullControl, AccessControlType.Allow));
            security.AddAccessRule(new PipeAccessRule(new SecurityIdentifier(WellKnownSidType.BuiltinUsersSid, null), PipeAccessRights.ReadWrite, AccessControlType.Allow));
            return security;
        }
    }
}
