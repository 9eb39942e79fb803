/*
 * Turns a backup job's destination into a concrete path. Non-local providers, UNC paths and fixed
 * local folders pass through unchanged. For removable destinations it scans the ready removable
 * drives once and matches the job's stored identity in a fixed priority: hardware ID, then volume
 * serial, then volume label, then the original drive letter. It appends the job's relative path to
 * the matched root. Every outcome is a ResolutionResult whose ResolutionMode names the rule that
 * matched, or FAILED.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using ElbeVex.Core;

namespace ElbeVex.Service
{
    public static class LocalDestinationResolver
    {
        /// <summary>
        /// On failure ResolvedPath is empty and ResolutionMode is "FAILED"; on success the mode
        /// names the matching rule.
        /// </summary>
        public sealed class ResolutionResult
        {
            public bool Success { get; set; }
            public string ResolvedPath { get; set; } = string.Empty;
            public string ResolutionMode { get; set; } = string.Empty;
            public string Message { get; set; } = string.Empty;
        }

        public static ResolutionResult Resolve(BackupJob? job)
        {
            if (job == null)
            {
                return Fail("Backup job is null.");
            }

            if (job.ProviderType != ProviderType.LocalNetwork)
            {
                // The path passes through without any check on its content, even when it is empty.
                return Success(job.LocalFolderPath, "STATIC_NON_LOCAL_PROVIDER", "Non-local provider path passthrough.");
            }

            if (string.IsNullOrWhiteSpace(job.LocalFolderPath))
            {
                return Fail("Local destination folder path is empty.");
            }

            // UNC must not consult FileSystemInfo.RootDirectory / local drive enumeration.
            if (job.LocalFolderPath.StartsWith(@"\\", StringComparison.Ordinal))
            {
                return Success(job.LocalFolderPath, "UNC_STATIC", "UNC destination path detected.");
            }

            // A non-removable destination uses LocalFolderPath as is; the stored device identity
            // fields are used only below.
            if (!job.IsRemovableDestination)
            {
                return Success(job.LocalFolderPath, "STATIC_LOCAL", "Static local destination path detected.");
            }

            // Enumerated once and reused by every matching step below, so each drive is queried
            // only once per call.
            var drives = GetDriveCandidates();

            // 1) Best match: hardware identity (survives USB port / drive-letter reassignment on the same stick)
            if (!string.IsNullOrWhiteSpace(job.LocalDeviceHardwareId))
            {
                // FirstOrDefault means that when several drives match, the first in DriveInfo
                // order wins; a drive with an empty ID cannot match because the job's ID is
                // non-blank.
                var byHardware = drives.FirstOrDefault(d =>
                    string.Equals(d.DeviceHardwareId, job.LocalDeviceHardwareId, StringComparison.OrdinalIgnoreCase));
                if (byHardware != null)
                {
                    var hardwarePath = CombineResolvedPath(byHardware.RootPath, job.LocalRelativePath);
                    return Success(hardwarePath, "HARDWARE_ID", $"Matched original removable device by hardware identity at {byHardware.RootPath}");
                }
            }

            // 2) Volume serial, then volume label
            if (!string.IsNullOrWhiteSpace(job.LocalVolumeSerial))
            {
                var serialMatch = drives.FirstOrDefault(d =>
                    string.Equals(d.VolumeSerial, job.LocalVolumeSerial, StringComparison.OrdinalIgnoreCase));

                if (serialMatch != null)
                {
                    var serialPath = CombineResolvedPath(serialMatch.RootPath, job.LocalRelativePath);
                    return Success(serialPath, "VOLUME_SERIAL", $"Matched removable destination by volume serial at {serialMatch.RootPath}");
                }
            }

            if (!string.IsNullOrWhiteSpace(job.LocalVolumeLabel))
            {
                var labelMatch = drives.FirstOrDefault(d =>
                    string.Equals(d.VolumeLabel, job.LocalVolumeLabel, StringComparison.OrdinalIgnoreCase));

                if (labelMatch != null)
                {
                    var labelPath = CombineResolvedPath(labelMatch.RootPath, job.LocalRelativePath);
                    return Success(labelPath, "VOLUME_LABEL", $"Matched removable destination by volume label at {labelMatch.RootPath}");
                }
            }

            // 3) Last resort: original drive letter on *any* removable drive (not the fixed OS drive letter)
            if (!string.IsNullOrWhiteSpace(job.LocalOriginalDriveRoot))
            {
                // Both sides are normalized, so a stored "E:" and a mounted "E:\" compare equal;
                // only removable drives are candidates here.
                var sameLetterRemovable = drives.FirstOrDefault(d =>
                    string.Equals(NormalizeRoot(d.RootPath), NormalizeRoot(job.LocalOriginalDriveRoot), StringComparison.OrdinalIgnoreCase));

                if (sameLetterRemovable != null)
                {
                    var fallbackPath = CombineResolvedPath(sameLetterRemovable.RootPath, job.LocalRelativePath);

                    return Success(
                        fallbackPath,
                        "SAME_DRIVE_LETTER",
                        $"Original device not found. Fallback applied using removable device mounted at {sameLetterRemovable.RootPath}");
                }
            }

            return Fail("Configured removable backup destination not detected.");
        }

        private sealed class DriveCandidate
        {
            public string RootPath { get; set; } = string.Empty;
            public DriveType DriveType { get; set; } = DriveType.Unknown;
            public string VolumeLabel { get; set; } = string.Empty;
            public string VolumeSerial { get; set; } = string.Empty;
            public string DeviceHardwareId { get; set; } = string.Empty;
        }

        /// <summary>
        /// Keeps only removable drives that report ready; any exception while reading a drive skips
        /// just that drive.
        /// </summary>
        private static List<DriveCandidate> GetDriveCandidates()
        {
            var list = new List<DriveCandidate>();

            foreach (var drive in DriveInfo.GetDrives())
            {
                try
                {
                    // Removable only - never RootDirectory.FullName for fixed OS volumes.
                    if (drive.DriveType != DriveType.Removable)
                    {
                        continue;
                    }

                    if (!drive.IsReady)
                    {
                        continue;
                    }

                    // Normalized to a trailing backslash, e.g. "E:\", the form used by the serial
                    // query and by path combining.
                    var root = NormalizeRoot(drive.RootDirectory.FullName);
                    var label = string.Empty;

                    try
                    {
                        // Read in its own try so that a failing label keeps the drive with an
                        // empty label instead of dropping it.
                        label = drive.VolumeLabel ?? string.Empty;
                    }
                    catch
                    {
                        label = string.Empty;
                    }

                    var serial = GetVolumeSerial(root);
                    var hardwareId = UsbHardwareIdentityResolver.GetHardwareIdForDriveRoot(root);

                    list.Add(new DriveCandidate
                    {
                        RootPath = root,
                        DriveType = drive.DriveType,
                        VolumeLabel = label,
                        VolumeSerial = serial,
                        DeviceHardwareId = hardwareId
                    });
                }
                catch
                {
                    // Ignore unreadable/offline candidates.
                }
            }

            return list;
        }

        private static string GetVolumeSerial(string rootPath)
        {
            try
            {
                // Buffers are required by the native call; their capacities are passed as the
                // sizes, and only the serial is used.
                var volumeName = new StringBuilder(261);
                var fileSystemName = new StringBuilder(261);

                var ok = GetVolumeInformation(
                    rootPath,
                    volumeName,
                    volumeName.Capacity,
                    out var serial,
                    out _,
                    out _,
                    fileSystemName,
                    fileSystemName.Capacity);

                if (ok)
                    return serial.ToString("X8");
            }
            catch
            {
                // ignore
            }

            return string.Empty;
        }

        private static string CombineResolvedPath(string rootPath, string? relativePath)
        {
            rootPath = NormalizeRoot(rootPath);

            // With no relative path the root is returned without its trailing backslash, e.g.
            // "E:\" becomes "E:".
            if (string.IsNullOrWhiteSpace(relativePath))
                return rootPath.TrimEnd('\\');

            // E.g. "E:\" with "Backups\Daily" gives "E:\Backups\Daily"; a rooted relative path
            // replaces the root, as Path.Combine does.
            return Path.Combine(rootPath, relativePath);
        }

        private static string NormalizeRoot(string? root)
        {
            if (string.IsNullOrWhiteSpace(root))
                return string.Empty;

            var trimmed = root.Trim();
            // E.g. " E: " becomes "E:\"; a blank input returns empty, which matches no drive root.
            if (!trimmed.EndsWith("\\"))
                trimmed += "\\";

            return trimmed;
        }

        private static ResolutionResult Success(string path, string mode, string message)
        {
            return new ResolutionResult
            {
                Success = true,
                ResolvedPath = path,
                ResolutionMode = mode,
                Message = message
            };
        }

        private static ResolutionResult Fail(string message)
        {
            return new ResolutionResult
            {
                Success = false,
                ResolvedPath = string.Empty,
                ResolutionMode = "FAILED",
                Message = message
            };
        }

        /// <summary>
        /// Serial number, component length and flags come back as out values; the name buffers must
        /// be writable StringBuilders.
        /// </summary>
        [System.Runtime.InteropServices.DllImport("kernel32.dll", SetLastError = true, CharSet = System.Runtime.InteropServices.CharSet.Auto)]
        private static extern bool GetVolumeInformation(
            string lpRootPathName,
            StringBuilder lpVolumeNameBuffer,
            int nVolumeNameSize,
            out uint lpVolumeSerialNumber,
            out uint lpMaximumComponentLength,
            out uint lpFileSystemFlags,
            StringBuilder lpFileSystemNameBuffer,
            int nFileSystemNameSize);
    }
}
