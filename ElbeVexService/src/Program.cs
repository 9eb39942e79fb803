/*
 * Runs as a Windows service host, or, when started with --install or --uninstall, only registers
 * or removes that service through sc.exe and returns. In the normal path it builds a generic host
 * and registers the JSON and license stores under ProgramData\ElbeVex, the staging, snapshot,
 * compression and transfer singletons, and a factory delegate that turns a provider type and cloud
 * account id into a storage service. It then starts two hosted services, the pipe server and the
 * scheduler, and waits for shutdown. Boot failures and unhandled exceptions are logged through
 * LoggingProvider and end the process with exit code 1.
 */
using ElbeVex.Core;
using Microsoft.Extensions.Configuration.UserSecrets;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Hosting;
using Microsoft.Extensions.Logging;
using System.Runtime.InteropServices;

namespace ElbeVex.Service;

public class Program
{
    [System.Runtime.Versioning.SupportedOSPlatform("windows")]
    public static async Task Main(string[] args)
    {
        // Only the first argument is inspected, ignoring case; any other argument, such as
        // "--foo", falls through and starts the service normally.
        if (args.Length > 0)
        {
            if (args[0].Equals("--install", StringComparison.OrdinalIgnoreCase)) { InstallService(); return; }
            if (args[0].Equals("--uninstall", StringComparison.OrdinalIgnoreCase)) { UninstallService(); return; }
        }

        try
        {
            var builder = Host.CreateApplicationBuilder(new HostApplicationBuilderSettings { Args = args,
                // This forces the host to understand absolute paths,
                // preventing the 'appsettings.json not found' crash.
                ContentRootPath = System.AppContext.BaseDirectory,
            });

            if (RuntimeInformation.IsOSPlatform(OSPlatform.Windows))
            {
                // The service name must match the name used by the sc.exe commands in
                // InstallService and UninstallService, which also use "ElbeVex".
                builder.Services.AddWindowsService(options => { options.ServiceName = "ElbeVex"; });
                builder.Logging.AddEventLog(settings => { settings.SourceName = "ElbeVex"; settings.LogName = "Application"; });
            }

            // Every state file lives under the shared CommonApplicationData folder, the same
            // parent that StagingCleanupService uses for its Staging root, so the service and its
            // tools find the same files whatever the account.
            string baseFolder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "ElbeVex");
            string jobsPath = Path.Combine(baseFolder, "jobs.json");
            string licenseKeyPath = Path.Combine(baseFolder, "license.key");
            string licensePath = Path.Combine(baseFolder, "license.details");
            string trialPath = Path.Combine(baseFolder, "trial.details");
            string cloudAccountsPath = Path.Combine(baseFolder, "cloud_accounts.json");

            builder.Services.AddSingleton<GoogleDriveAuthBootstrapService>();
            builder.Services.AddSingleton<GoogleTokenStorageProvisioner>();
            builder.Services.AddSingleton<GoogleDriveSessionFactory>();
            builder.Services.AddSingleton<OneDriveTokenStorageProvisioner>();

            // These are registered with factory lambdas because their constructors take file
            // paths; the paths are captured from the locals above.
            builder.Services.AddSingleton<JobRepository>(sp => new JobRepository(jobsPath));
            builder.Services.AddSingleton<CloudAccountRepository>(sp => new CloudAccountRepository(cloudAccountsPath));
            builder.Services.AddSingleton<LicenseService>(sp => new LicenseService(licenseKeyPath, licensePath, trialPath));

            builder.Services.AddSingleton<StagingService>();
            builder.Services.AddSingleton<VssSnapshotService>();
            builder.Services.AddSingleton<StagingCleanupService>();
            builder.Services.AddSingleton<CompressionService>();
            builder.Services.AddSingleton<TransferRetryPolicy>();
            builder.Services.AddSingleton<BackupTransferService>();
            builder.Services.AddSingleton<BackupExecutionEngine>();

            // Each call builds a new storage service rather than a cached one. Account lookup and
            // validation happen per call, so an account added to cloud_accounts.json after start
            // can still be used. A provider type other than the two listed throws
            // NotSupportedException.
            builder.Services.AddSingleton<Func<ProviderType, string, ICloudStorageService>>(sp => (providerType, cloudAccountId) =>
            {
                return providerType switch
                {
                    ProviderType.GoogleDrive => CreateGoogleDriveService(sp, cloudAccountId),
                    ProviderType.OneDrive => CreateOneDriveService(sp, cloudAccountId),
                    _ => throw new NotSupportedException($"Cloud Provider {providerType} is not supported.")
                };
            });

            builder.Services.AddSingleton<BackupOrchestrator>();
            builder.Services.AddSingleton<BackupPipeCommandHandler>();
            builder.Services.AddHostedService<BackupPipeServer>();
            builder.Services.AddHostedService<BackupSchedulerService>();

            builder.Logging.SetMinimumLevel(LogLevel.Information);

            // The handler is attached before the host is built, so exceptions that escape any
            // thread while the host runs are logged, and the process then ends with exit code 1. A
            // non-Exception object thrown is replaced by a generic exception so that something is
            // still logged.
            AppDomain.CurrentDomain.UnhandledException += (sender, e) =>
            {
                var ex = e.ExceptionObject as Exception ?? new Exception("Unknown Critical Error");
                LoggingProvider.LogException(ex, "CRITICAL_UNHANDLED");
                Environment.Exit(1);
            };

            var host = builder.Build();
            await host.StartAsync();

            // The start notice goes through LogException wrapped in an Exception, tagged
            // SYSTEM_START, so it lands in the same log as failures.
            LoggingProvider.LogException(new Exception("Service Engine Initialized Successfully."), "SYSTEM_START");
            // Blocks until the host is asked to stop, for example by a service stop or Ctrl+C.
            await host.WaitForShutdownAsync();
        }
        catch (Exception ex)
        {
            LoggingProvider.LogException(ex, "FATAL_BOOT_FAILURE");
            Environment.Exit(1);
        }
    }

    /// <summary>
    /// Checks run in order: blank id, then unknown account, then wrong provider, and each throws
    /// InvalidOperationException. For example, the id of a OneDrive account passed with
    /// ProviderType.GoogleDrive passes the first two checks and fails the third.
    /// </summary>
    private static ICloudStorageService CreateGoogleDriveService(IServiceProvider sp, string cloudAccountId)
    {
        if (string.IsNullOrWhiteSpace(cloudAccountId))
        {
            throw new InvalidOperationException("CloudAccountId is required for Google Drive backups.");
        }

        var cloudAccountRepository = sp.GetRequiredService<CloudAccountRepository>();
        var account = cloudAccountRepository.GetAccountById(cloudAccountId);
        if (account == null)
        {
            throw new InvalidOperationException($"The linked cloud account '{cloudAccountId}' was not found.");
        }

        if (account.ProviderType != ProviderType.GoogleDrive)
        {
            throw new InvalidOperationException($"Cloud account '{cloudAccountId}' is not a Google Drive account.");
        }

        var logger = sp.GetRequiredService<ILogger<GoogleDriveService>>();
        var sessionFactory = sp.GetRequiredService<GoogleDriveSessionFactory>();
        // The Google service gets the shared session factory, while the OneDrive service below
        // gets the token-storage provisioner instead.
        return new GoogleDriveService(logger, account, sessionFactory);
    }

    private static ICloudStorageService CreateOneDriveService(IServiceProvider sp, string cloudAccountId)
    {
        if (string.IsNullOrWhiteSpace(cloudAccountId))
        {
            throw new InvalidOperationException("CloudAccountId is required for OneDrive backups.");
        }

        var cloudAccountRepository = sp.GetRequiredService<CloudAccountRepository>();
        var account = cloudAccountRepository.GetAccountById(cloudAccountId);
        if (account == null)
        {
            throw new InvalidOperationException($"The linked cloud account '{cloudAccountId}' was not found.");
        }

        if (account.ProviderType != ProviderType.OneDrive)
        {
            throw new InvalidOperationException($"Cloud account '{cloudAccountId}' is not a OneDrive account.");
        }

        var logger = sp.GetRequiredService<ILogger<OneDriveService>>();
        var tokenStorageProvisioner = sp.GetRequiredService<OneDriveTokenStorageProvisioner>();
        return new OneDriveService(logger, account, tokenStorageProvisioner);
    }

    [System.Runtime.Versioning.SupportedOSPlatform("windows")]
    private static void InstallService()
    {
        try
        {
            string exe = System.Diagnostics.Process.GetCurrentProcess().MainModule?.FileName;
            // The executable path is wrapped in escaped quotes so that a path with spaces, such as
            // C:\Program Files\ElbeVex\ElbeVexService.exe, stays one token for the service
            // manager. sc.exe needs the space after "binPath=" and "start=".
            RunSc($"create ElbeVex binPath= \"\\\"{exe}\\\"\" start= auto");
            RunSc("description ElbeVex \"Professional automated cloud backup service for ElbeVex.\"");
            // Resets the failure count after 86400 seconds (one day) and restarts the service
            // 60000 ms (one minute) after a failure.
            RunSc("failure ElbeVex reset= 86400 actions= restart/60000");
            RunSc("start ElbeVex");
            Console.WriteLine("Service installed and started successfully.");
        }
        catch (Exception ex) { Console.WriteLine($"Installation failed: {ex.Message}"); }
    }

    [System.Runtime.Versioning.SupportedOSPlatform("windows")]
    private static void UninstallService()
    {
        // Stops the service first so that the delete acts on a service that is no longer running.
        RunSc("stop ElbeVex");
        RunSc("delete ElbeVex");
        Console.WriteLine("Service stopped and removed.");
    }

    private static void RunSc(string args)
    {
        // Each sc.exe call is waited for, so create runs before description, failure and start.
        // Its output and exit code are not read.
        var p = System.Diagnostics.Process.Start(new System.Diagnostics.ProcessStartInfo("sc.exe", args) { CreateNoWindow = true, UseShellExecute = false });
        p?.WaitForExit();
    }
}
