using System;
using System.Management;
using ElbeVex.Core;

namespace ElbeVex.Service;

/// <summary>
/// Resolves a stable hardware identifier for a mounted volume root (e.g., D:\).
/// Uses WMI (System.Management), Windows only.
/// </summary>
public static class UsbHardwareIdentityResolver
{
    /// <summary>
    /// Resolves a stable PNP Device ID for a USB drive's hardware (PNPDeviceID).
    /// DriveRoot should look like "D:\" or "D:".
    /// </summary>
    public static string GetHardwareIdForDriveRoot(string driveRoot)
    {
        try
        {
            if (string.IsNullOrWhiteSpace(driveRoot))
                return string.Empty;

            var driveLetter = NormalizeDriveLetter(driveRoot);
            if (string.IsNullOrWhiteSpace(driveLetter))
                return string.Empty;

            // 1) LogicalDisk ("D:") -> Partition
            var partitionDeviceId = GetPartitionDeviceId(driveLetter);
            if (string.IsNullOrWhiteSpace(partitionDeviceId))
                return string.Empty;

            // 2) Partition -> DiskDrive
            var diskDriveDeviceId = GetDiskDriveDeviceId(partitionDeviceId);
            if (string.IsNullOrWhiteSpace(diskDriveDeviceId))
                return string.Empty;

            // 3) DiskDrive -> PNPDeviceID
            return GetPnpDeviceId(diskDriveDeviceId) ?? string.Empty;
        }
        catch (Exception ex)
        {
            // Must never crash polling/service enumeration.
            LoggingProvider.LogException(ex, "UsbHardwareIdentityResolver.GetHardwareIdForDriveRoot:" + driveRoot);
            return string.Empty;
        }
    }

    private static string? GetPartitionDeviceId(string logicalDiskDeviceId)
    {
        var escaped = EscapeWmiString(logicalDiskDeviceId);

        var query = $@"
SELECT * FROM Win32_LogicalDiskToPartition
WHERE Dependent LIKE '%DeviceID=""{escaped}""%'";

        using var searcher = NewSearcher(query);
        using var results = searcher.Get();

        foreach (var association in results)
        {
            try
            {
                var antecedent = association["Antecedent"]?.ToString();
                if (string.IsNullOrWhiteSpace(antecedent))
                    continue;

                var deviceId = ExtractDeviceIdFromAssociationPath(antecedent);
                if (!string.IsNullOrWhiteSpace(deviceId))
                    return deviceId;
            }
            catch
            {
                // Best-effort; do not fail enumeration.
            }
        }

        return null;
    }

    private static string? GetDiskDriveDeviceId(string partitionDeviceId)
    {
        var escaped = EscapeWmiString(partitionDeviceId);

        var query = $@"
SELECT * FROM Win32_DiskDriveToDiskPartition
WHERE Dependent LIKE '%DeviceID=""{escaped}""%'";

        using var searcher = NewSearcher(query);
        using var results = searcher.Get();

        foreach (var association in results)
        {
            try
            {
                var antecedent = association["Antecedent"]?.ToString();
                if (string.IsNullOrWhiteSpace(antecedent))
                    continue;

                var deviceId = ExtractDeviceIdFromAssociationPath(antecedent);
                if (!string.IsNullOrWhiteSpace(deviceId))
                    return deviceId;
            }
            catch
            {
                // Best-effort.
            }
        }

        return null;
    }

    private static string? GetPnpDeviceId(string diskDriveDeviceId)
    {
        var escaped = EscapeWmiString(diskDriveDeviceId);

        // Win32_DiskDrive.DeviceID is the same device id we derived from the association.
        var query = $@"
SELECT PNPDeviceID FROM Win32_DiskDrive
WHERE DeviceID = ""{escaped}""";

        using var searcher = NewSearcher(query);
        using var results = searcher.Get();

        foreach (var diskDrive in results)
        {
            try
            {
                var pnp = diskDrive["PNPDeviceID"]?.ToString();
                if (!string.IsNullOrWhiteSpace(pnp))
                    return pnp;
            }
            catch
            {
                // Best-effort.
            }
        }

        return null;
    }

    private static ManagementObjectSearcher NewSearcher(string query)
    {
        // Must use the ROOT\CIMV2 scope by default for Win32_* classes.
        return new ManagementObjectSearcher("root\\CIMV2", query);
    }

    private static string NormalizeDriveLetter(string driveRoot)
    {
        // Convert "D:\" -> "D:"
        var trimmed = driveRoot.Trim();
        if (trimmed.EndsWith("\\"))
            trimmed = trimmed.Substring(0, trimmed.Length - 1);

        if (trimmed.Length == 2 && trimmed[1] == ':')
            return trimmed.ToUpperInvariant();

        return string.Empty;
    }

    private static string EscapeWmiString(string input)
    {
        // Escape backslashes and quotes for use inside WQL string literals.
        return input.Replace("\\", "\\\\").Replace("'", "\\'").Replace("\"", "\\\"");
    }

    /// <summary>
    /// Win32_*ToPartition associations return Antecedent like:
    /// \\.\ROOT\CIMV2:Win32_DiskDrive.DeviceID="\\\\.\\PHYSICALDRIVE1"
    /// We extract the DeviceID token string for WQL by parsing after DeviceID="
    /// </summary>
    private static string? ExtractDeviceIdFromAssociationPath(string associationPath)
    {
        // Anchor on DeviceID="..."
        // In real strings, the path contains \\ inside, so we just grab until the next quote.
        const string anchor = "DeviceID=\"";

        var idx = associationPath.IndexOf(anchor, StringComparison.OrdinalIgnoreCase);
        if (idx < 0)
            return null;

        idx += anchor.Length;
        var end = associationPath.IndexOf("\"", idx, StringComparison.OrdinalIgnoreCase);
        if (end <= idx)
            return null;

        var raw = associationPath.Substring(idx, end - idx);

        // Association paths escape backslashes; unescape them to get the plain DeviceID.
        return raw.Replace("\\\\", "\\");
    }
}
