using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.Versioning;
using System.Threading.Tasks;
using ElbeVex.Core;
using Microsoft.Extensions.Logging;
using Newtonsoft.Json;

namespace ElbeVex.Service
{
    /// <summary>
    /// Carries out one command of the App's BackupPipeClient and builds its reply. Every path
    /// returns a reply; a failure becomes Success=false with the reason in Message.
    /// </summary>
    [SupportedOSPlatform("windows")]
    public class BackupPipeCommandHandler
    {
        // An empty or malformed job id, or a job that is already running, is rejected as soon as the run starts;
        // a well-formed id of no saved job answers success and starts nothing.
        private static readonly TimeSpan RunRejectionWindow = TimeSpan.FromMilliseconds(250);

        private readonly ILogger<BackupPipeCommandHandler> _logger;
        private readonly BackupOrchestrator _orchestrator;
        private readonly GoogleDriveAuthBootstrapService _googleAuthBootstrapService;
        private readonly CloudAccountRepository _cloudAccountRepository;
        private readonly Func<ProviderType, string, ICloudStorageService> _serviceFactory;

        public BackupPipeCommandHandler(
            ILogger<BackupPipeCommandHandler> logger,
            BackupOrchestrator orchestrator,
            GoogleDriveAuthBootstrapService googleAuthBootstrapService,
            CloudAccountRepository cloudAccountRepository,
            Func<ProviderType, string, ICloudStorageService> serviceFactory)
        {
            _logger = logger ?? throw new ArgumentNullException(nameof(logger));
            _orchestrator = orchestrator ?? throw new ArgumentNullException(nameof(orchestrator));
            _googleAuthBootstrapService = googleAuthBootstrapService ?? throw new ArgumentNullException(nameof(googleAuthBootstrapService));
            _cloudAccountRepository = cloudAccountRepository ?? throw new ArgumentNullException(nameof(cloudAccountRepository));
            _serviceFactory = serviceFactory ?? throw new ArgumentNullException(nameof(serviceFactory));
        }

        public async Task<IpcResponse> HandleAsync(PipeCommand? command)
        {
            if (command == null || string.IsNullOrWhiteSpace(command.Command))
                return Fail("No command was given.");

            string payload = command.Payload ?? string.Empty;
            try
            {
                switch (command.Command)
                {
                    case "GET_JOBS":
                        // The App reads this list with default serializer settings.
                        return Ok(JsonConvert.SerializeObject(_orchestrator.GetJobs() ?? new List<BackupJob>()));

                    case "RUN_JOB":
                        return await StartJobAsync(Read<RunJobRequest>(payload));

                    case "CANCEL_JOB":
                        return _orchestrator.CancelJob(payload.Trim()) ? Ok() : Fail("The job is not running.");

                    case "SAVE_JOB":
                        var job = JsonConvert.DeserializeObject<BackupJob>(payload)
                            ?? throw new ArgumentException("The job to save is missing.");
                        _orchestrator.AddOrUpdateJob(job);
                        return Ok();

                    case "DELETE_JOB":
                        _orchestrator.DeleteJob(payload.Trim());
                        return Ok();

                    case "RESTORE_ARCHIVE":
                        var restore = Read<RestoreRequest>(payload);
                        await _orchestrator.RestoreArchiveAsync(restore.ArchivePath ?? string.Empty, restore.DestinationDirectory ?? string.Empty,
                            restore.ArchivePassword ?? StoredArchivePassword(restore.ArchivePath));
                        return Ok();

                    case "GET_AUTH_URL":
                        RequireGoogleDrive(ParseProvider(payload));
                        return Ok(await _googleAuthBootstrapService.GetManualAuthUrlAsync());

                    case "SUBMIT_AUTH_CODE":
                        var auth = Read<CloudRequest>(payload);
                        RequireGoogleDrive(auth.Provider);
                        await _googleAuthBootstrapService.ExchangeCodeAndCreateOrUpdateAccountAsync(auth.Code ?? string.Empty);
                        return Ok();

                    case "REVOKE_TOKEN":
                        await RevokeAsync(payload);
                        return Ok();

                    case "CREATE_FOLDER":
                        var create = Read<CloudRequest>(payload);
                        return await CreateFolderAsync(create.Provider, create);

                    case "LIST_ONEDRIVE_FOLDERS":
                        return await ListFoldersAsync(ProviderType.OneDrive, Read<CloudRequest>(payload));

                    case "LIST_GOOGLE_FOLDERS":
                        return await ListFoldersAsync(ProviderType.GoogleDrive, Read<CloudRequest>(payload));

                    case "CREATE_ONEDRIVE_FOLDER_IN_PARENT":
                        return await CreateFolderAsync(ProviderType.OneDrive, Read<CloudRequest>(payload));

                    case "CREATE_GOOGLE_FOLDER_IN_PARENT":
                        return await CreateFolderAsync(ProviderType.GoogleDrive, Read<CloudRequest>(payload));

                    case "REFRESH_ONEDRIVE_TOKEN":
                        return await RefreshOneDriveAsync(payload);

                    default:
                        return Fail($"Unknown command '{command.Command}'.");
                }
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "Pipe command {Command} failed.", command.Command);
                return Fail(ex.Message);
            }
        }

        private async Task<IpcResponse> StartJobAsync(RunJobRequest request)
        {
            // The reply does not wait for the backup: progress and completion go out on the event pipe.
            var run = Task.Run(() => _orchestrator.ExecuteJobById(
                request.JobId.ToString(),
                request.SourcePathOverride,
                request.EnableBackupEncryption,
                request.ArchiveEncryptionMode,
                request.ArchivePassword));

            await Task.WhenAny(run, Task.Delay(RunRejectionWindow));
            if (run.IsFaulted)
                return Fail(run.Exception!.GetBaseException().Message);

            _ = run.ContinueWith(
                t => _logger.LogError(t.Exception!.GetBaseException(), "Manual run of job {JobId} failed.", request.JobId),
                TaskContinuationOptions.OnlyOnFaulted);
            return Ok();
        }

        private async Task RevokeAsync(string payload)
        {
            ProviderType provider;
            string? cloudAccountId = null;
            if (IsJsonObject(payload))
            {
                var request = Read<CloudRequest>(payload);
                provider = request.Provider;
                cloudAccountId = request.CloudAccountId;
            }
            else
            {
                provider = ParseProvider(payload);
            }

            // Without an account id every linked account of the provider is signed out.
            var accountIds = string.IsNullOrWhiteSpace(cloudAccountId)
                ? _cloudAccountRepository.GetAccountsByProvider(provider).Select(a => a.AccountId).ToList()
                : new List<string> { cloudAccountId };

            foreach (var accountId in accountIds)
                await _serviceFactory(provider, accountId).RevokeAccessAsync();
        }

        private async Task<IpcResponse> RefreshOneDriveAsync(string payload)
        {
            // The JSON form names the account; the bare "Refresh" form covers every active OneDrive account.
            var accountIds = IsJsonObject(payload)
                ? new List<string> { Read<CloudRequest>(payload).CloudAccountId ?? string.Empty }
                : _cloudAccountRepository.GetActiveAccountsByProvider(ProviderType.OneDrive).Select(a => a.AccountId).ToList();

            if (accountIds.Count == 0)
                return Fail("No OneDrive account is linked.");

            foreach (var accountId in accountIds)
            {
                var service = _serviceFactory(ProviderType.OneDrive, accountId);
                if (!await service.IsReadyAsync())
                    return Fail(service.LastReadinessException?.Message ?? $"The OneDrive session of account '{accountId}' is not ready.");
            }

            return Ok();
        }

        private async Task<IpcResponse> ListFoldersAsync(ProviderType provider, CloudRequest request)
        {
            var service = _serviceFactory(provider, request.CloudAccountId ?? string.Empty);
            var folders = await service.ListFoldersAsync(await ResolveParentIdAsync(service, request.ParentFolderId));
            return Ok(JsonConvert.SerializeObject(folders ?? new List<CloudFolder>(), BackupPipeServer.JsonSettings));
        }

        private async Task<IpcResponse> CreateFolderAsync(ProviderType provider, CloudRequest request)
        {
            if (string.IsNullOrWhiteSpace(request.FolderName))
                throw new ArgumentException("A folder name is required.");

            var service = _serviceFactory(provider, request.CloudAccountId ?? string.Empty);
            string folderId = await service.CreateFolderAsync(request.FolderName, await ResolveParentIdAsync(service, request.ParentFolderId));
            if (string.IsNullOrWhiteSpace(folderId))
                return Fail("The folder could not be created.");

            var folder = new CloudFolder
            {
                Id = folderId,
                Name = request.FolderName,
                RelativePath = await service.GetFolderPathAsync(folderId)
            };
            return Ok(JsonConvert.SerializeObject(folder, BackupPipeServer.JsonSettings));
        }

        // No parent means the provider's root, the same one for listing and for creating.
        private static async Task<string> ResolveParentIdAsync(ICloudStorageService service, string? parentFolderId) =>
            string.IsNullOrWhiteSpace(parentFolderId) ? (await service.GetRootFolderAsync()).Id : parentFolderId;

        private static ProviderType ParseProvider(string name)
        {
            if (Enum.TryParse(name.Trim(), true, out ProviderType provider) && Enum.IsDefined(provider))
                return provider;
            throw new ArgumentException($"Unknown provider '{name}'.");
        }

        private static void RequireGoogleDrive(ProviderType provider)
        {
            if (provider != ProviderType.GoogleDrive)
                throw new NotSupportedException($"Sign-in through the service is not supported for {provider}.");
        }

        private static bool IsJsonObject(string payload) => payload.TrimStart().StartsWith('{');

        private static T Read<T>(string payload) where T : class =>
            JsonConvert.DeserializeObject<T>(payload, BackupPipeServer.JsonSettings)
            ?? throw new ArgumentException("The command payload is missing.");

        // Without a recovery file the App sends no password: on the same system the job that wrote
        // the archive ("{yyyy-MM-dd_HH-mm-ss}_{job name}.zip") still holds it.
        private string? StoredArchivePassword(string? archivePath)
        {
            var name = Path.GetFileNameWithoutExtension(archivePath ?? string.Empty);
            var job = _orchestrator.GetJobs()?.FirstOrDefault(j => !string.IsNullOrWhiteSpace(j.ArchivePasswordEncrypted)
                && name.EndsWith("_" + BackupExecutionEngine.SanitizePathSegment(j.Name), StringComparison.OrdinalIgnoreCase));
            return job == null ? null : EncryptionHelper.DecryptFromBase64(job.ArchivePasswordEncrypted!);
        }

        private static IpcResponse Ok(string? payload = null) => new IpcResponse { Success = true, Payload = payload };

        private static IpcResponse Fail(string message) => new IpcResponse { Success = false, Message = message };

        private sealed class RunJobRequest
        {
            public Guid JobId { get; set; }
            public string? SourcePathOverride { get; set; }
            public bool EnableBackupEncryption { get; set; }
            public BackupEncryptionMode ArchiveEncryptionMode { get; set; }
            public string? ArchivePassword { get; set; }
        }

        private sealed class RestoreRequest
        {
            public string? ArchivePath { get; set; }
            public string? DestinationDirectory { get; set; }
            public string? ArchivePassword { get; set; }
        }

        private sealed class CloudRequest
        {
            public ProviderType Provider { get; set; }
            public string? CloudAccountId { get; set; }
            public string? ParentFolderId { get; set; }
            public string? FolderName { get; set; }
            public string? Code { get; set; }
        }
    }
}
