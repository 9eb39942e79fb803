/*
 * Holds one backup job's configuration and run state, and raises PropertyChanged whenever a
 * property is set to a different value. Every settable property routes through SetField, which
 * skips the event when the new value equals the old one. IsNetworkPath and RequiresVss are
 * computed on each read from LocalFolderPath and SourcePaths and raise no change event of their
 * own. LiveLog is excluded from JSON and is always present.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using Newtonsoft.Json;

namespace ElbeVex.Core
{
    public class BackupJob : INotifyPropertyChanged
    {
        private Guid _jobId;
        private string _name = string.Empty;
        private string _status = string.Empty;
        private ProviderType _providerType;
        private string _cloudProvider = string.Empty;
        private double _progressValue;
        private double _displayProgressValue;
        private int _fileCount;
        private long _sourceBytes;
        private long _totalBytes;
        private string? _lastErrorMessage;
        private int _retryCount;
        private DateTime? _lastAttemptTime;
        private DateTime? _lastRunTime;
        private string? _nextScheduledRun;
        private bool _isEnabled;
        private BackupSchedule? _schedule;
        private BackupCompressionMode _compressionMode;
        /// <summary>
        /// These start as empty lists rather than null, but the setters accept any value, so
        /// RequiresVss still checks SourcePaths for null.
        /// </summary>
        private List<string> _sourcePaths = new();
        private List<NetworkSourceCredential> _sourceNetworkCredentials = new();
        private int _retentionDays;
        private string? _localFolderPath;
        private bool _isRemovableDestination;
        private string? _localOriginalDriveRoot;
        private string? _localRelativePath;
        private string? _localDeviceHardwareId;
        private string? _localVolumeSerial;
        private string? _localVolumeLabel;
        private bool _useNetworkCredentials;
        private string? _networkUsername;
        private string? _networkPasswordEncrypted;
        private string? _networkDomain;
        private string? _cloudAccountId;
        private string? _destinationFolderId;
        private string? _destinationFolderPath;
        private bool _enableBackupEncryption;
        private BackupEncryptionMode _archiveEncryptionMode;
        private string? _archivePasswordEncrypted;
        private int _archivePasswordVersion;
        private bool _recoveryFileExported;
        private DateTime? _recoveryFileExportedAtUtc;
        private string? _recoveryFileName;

        public event PropertyChangedEventHandler? PropertyChanged;

        public Guid JobId { get => _jobId; set => SetField(ref _jobId, value); }

        public string Name { get => _name; set => SetField(ref _name, value); }

        /// <summary>Free text such as "Idle", "Running...", "Success", "Failed" or "Deferred".</summary>
        public string Status { get => _status; set => SetField(ref _status, value); }

        public ProviderType ProviderType { get => _providerType; set => SetField(ref _providerType, value); }

        /// <summary>Display text of the destination.</summary>
        public string CloudProvider { get => _cloudProvider; set => SetField(ref _cloudProvider, value); }

        public double ProgressValue { get => _progressValue; set => SetField(ref _progressValue, value); }

        public double DisplayProgressValue { get => _displayProgressValue; set => SetField(ref _displayProgressValue, value); }

        public int FileCount { get => _fileCount; set => SetField(ref _fileCount, value); }

        public long SourceBytes { get => _sourceBytes; set => SetField(ref _sourceBytes, value); }

        public long TotalBytes { get => _totalBytes; set => SetField(ref _totalBytes, value); }

        public string? LastErrorMessage { get => _lastErrorMessage; set => SetField(ref _lastErrorMessage, value); }

        public int RetryCount { get => _retryCount; set => SetField(ref _retryCount, value); }

        public DateTime? LastAttemptTime { get => _lastAttemptTime; set => SetField(ref _lastAttemptTime, value); }

        public DateTime? LastRunTime { get => _lastRunTime; set => SetField(ref _lastRunTime, value); }

        public string? NextScheduledRun { get => _nextScheduledRun; set => SetField(ref _nextScheduledRun, value); }

        public bool IsEnabled { get => _isEnabled; set => SetField(ref _isEnabled, value); }

        public BackupSchedule? Schedule { get => _schedule; set => SetField(ref _schedule, value); }

        public BackupCompressionMode CompressionMode { get => _compressionMode; set => SetField(ref _compressionMode, value); }

        /// <summary>
        /// Replacing the list raises PropertyChanged, but adding to or removing from the existing
        /// list does not, because SetField only sees assignments.
        /// </summary>
        public List<string> SourcePaths { get => _sourcePaths; set => SetField(ref _sourcePaths, value); }

        public List<NetworkSourceCredential> SourceNetworkCredentials { get => _sourceNetworkCredentials; set => SetField(ref _sourceNetworkCredentials, value); }

        public int RetentionDays { get => _retentionDays; set => SetField(ref _retentionDays, value); }

        public string? LocalFolderPath { get => _localFolderPath; set => SetField(ref _localFolderPath, value); }

        /// <summary>True when the local destination is a UNC path (\\server\share).</summary>
        public bool IsNetworkPath => IsUnc(LocalFolderPath);

        public bool IsRemovableDestination { get => _isRemovableDestination; set => SetField(ref _isRemovableDestination, value); }

        public string? LocalOriginalDriveRoot { get => _localOriginalDriveRoot; set => SetField(ref _localOriginalDriveRoot, value); }

        public string? LocalRelativePath { get => _localRelativePath; set => SetField(ref _localRelativePath, value); }

        public string? LocalDeviceHardwareId { get => _localDeviceHardwareId; set => SetField(ref _localDeviceHardwareId, value); }

        /// <summary>Volume serial number as 8 upper-case hex digits.</summary>
        public string? LocalVolumeSerial { get => _localVolumeSerial; set => SetField(ref _localVolumeSerial, value); }

        public string? LocalVolumeLabel { get => _localVolumeLabel; set => SetField(ref _localVolumeLabel, value); }

        public bool UseNetworkCredentials { get => _useNetworkCredentials; set => SetField(ref _useNetworkCredentials, value); }

        public string? NetworkUsername { get => _networkUsername; set => SetField(ref _networkUsername, value); }

        public string? NetworkPasswordEncrypted { get => _networkPasswordEncrypted; set => SetField(ref _networkPasswordEncrypted, value); }

        public string? NetworkDomain { get => _networkDomain; set => SetField(ref _networkDomain, value); }

        public string? CloudAccountId { get => _cloudAccountId; set => SetField(ref _cloudAccountId, value); }

        public string? DestinationFolderId { get => _destinationFolderId; set => SetField(ref _destinationFolderId, value); }

        /// <summary>Cloud-relative folder path, '\'-separated.</summary>
        public string? DestinationFolderPath { get => _destinationFolderPath; set => SetField(ref _destinationFolderPath, value); }

        public bool EnableBackupEncryption { get => _enableBackupEncryption; set => SetField(ref _enableBackupEncryption, value); }

        public BackupEncryptionMode ArchiveEncryptionMode { get => _archiveEncryptionMode; set => SetField(ref _archiveEncryptionMode, value); }

        public string? ArchivePasswordEncrypted { get => _archivePasswordEncrypted; set => SetField(ref _archivePasswordEncrypted, value); }

        public int ArchivePasswordVersion { get => _archivePasswordVersion; set => SetField(ref _archivePasswordVersion, value); }

        public bool RecoveryFileExported { get => _recoveryFileExported; set => SetField(ref _recoveryFileExported, value); }

        public DateTime? RecoveryFileExportedAtUtc { get => _recoveryFileExportedAtUtc; set => SetField(ref _recoveryFileExportedAtUtc, value); }

        public string? RecoveryFileName { get => _recoveryFileName; set => SetField(ref _recoveryFileName, value); }

        /// <summary>True when a source lies on a local volume, which the service snapshots before staging.</summary>
        public bool RequiresVss => SourcePaths != null && SourcePaths.Any(IsLocalVolumePath);

        /// <summary>Run log shown by the App only; never serialized, so it is never null.</summary>
        [JsonIgnore]
        public ObservableCollection<string> LiveLog { get; } = new();

        /// <summary>
        /// Leading whitespace is ignored. Any path that starts with two backslashes counts,
        /// including prefixed forms such as \\?\C:\.
        /// </summary>
        private static bool IsUnc(string? path)
        {
            return !string.IsNullOrWhiteSpace(path) && path.Trim().StartsWith(@"\\", StringComparison.Ordinal);
        }

        /// <summary>
        /// A source counts only if it is not UNC, is fully qualified (so "C:Data" and "\Data" are
        /// excluded) and has a root. The whitespace test runs first, so the Path methods never
        /// receive null.
        /// </summary>
        private static bool IsLocalVolumePath(string path)
        {
            return !string.IsNullOrWhiteSpace(path)
                && !IsUnc(path)
                && Path.IsPathFullyQualified(path)
                && !string.IsNullOrWhiteSpace(Path.GetPathRoot(path));
        }

        /// <summary>
        /// Uses EqualityComparer&lt;T&gt;.Default, so strings and value types compare by value and
        /// lists by reference. Assigning the same list instance raises nothing, while a new list
        /// with equal contents raises the event. CallerMemberName fills in the calling property's
        /// name.
        /// </summary>
        private void SetField<T>(ref T field, T value, [CallerMemberName] string? propertyName = null)
        {
            if (EqualityComparer<T>.Default.Equals(field, value))
                return;

            field = value;
            // The field is updated before the event fires, so handlers that read the property see
            // the new value.
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }
    }
}
