/*
 * Creates and deletes Volume Shadow Copy snapshots through the WMI Win32_ShadowCopy class in
 * root\cimv2. CreateSnapshot first requires the process to run as LocalSystem or as an
 * Administrator. It then asks WMI to create a client-accessible shadow of the volume and looks up
 * the new shadow by its returned ID to read its device object path. It returns the ID, the volume
 * and that path as a VssSnapshot. DeleteSnapshot takes that same ID and removes every matching
 * shadow. Each call opens its own WMI scope with privileges enabled and escapes IDs before placing
 * them in WQL.
 */
using System;
using System.Management;
using System.Runtime.Versioning;
using System.Security.Principal;
using ElbeVex.Core;

namespace ElbeVex.Service
{
    /// <summary>VSS shadow copy lifecycle for USB/cloud sync source.</summary>
    [SupportedOSPlatform("windows")]
    public sealed class VssSnapshotService
    {
        public VssSnapshot CreateSnapshot(string volumeRoot)
        {
            if (string.IsNullOrWhiteSpace(volumeRoot))
                throw new ArgumentException("Volume root is required for VSS snapshot creation.", nameof(volumeRoot));

            // Checked before any WMI work, so a missing elevation produces this explanatory error
            // rather than a WMI failure code.
            EnsureElevatedProcess();

            // WMI is given the volume with a trailing backslash, for example "D:" becomes "D:\"
            // while "D:\" is unchanged.
            var normalizedVolume = volumeRoot.EndsWith("\\", StringComparison.Ordinal)
                ? volumeRoot
                : volumeRoot + "\\";

            try
            {
                // Enables the calling token's privileges on the WMI connection and lets the
                // provider impersonate the caller.
                var options = new ConnectionOptions
                {
                    EnablePrivileges = true,
                    Impersonation = ImpersonationLevel.Impersonate
                };

                var scope = new ManagementScope("\\\\.\\root\\cimv2", options);
                scope.Connect();

                using var shadowClass = new ManagementClass(scope, new ManagementPath("Win32_ShadowCopy"), null);
                using var createParams = shadowClass.GetMethodParameters("Create");
                createParams["Context"] = "ClientAccessible";
                createParams["Volume"] = normalizedVolume;

                using var result = shadowClass.InvokeMethod("Create", createParams, null);
                // A nonzero ReturnValue means Create failed; that code is put into the error
                // message as is.
                var returnValue = Convert.ToUInt32(result["ReturnValue"]);
                if (returnValue != 0)
                {
                    throw new InvalidOperationException(
                        $"VSS snapshot failed for {normalizedVolume} (WMI Code: {returnValue}). " +
                        "Ensure Volume Shadow Copy is enabled and the service has administrator privileges.");
                }

                var shadowId = Convert.ToString(result["ShadowID"]) ?? string.Empty;
                if (string.IsNullOrWhiteSpace(shadowId))
                    throw new InvalidOperationException($"VSS snapshot for {normalizedVolume} did not return a shadow copy id.");

                // Create returns only the shadow's ID, so the new instance is looked up by that ID
                // to read its DeviceObject.
                using var searcher = new ManagementObjectSearcher(
                    scope,
                    new ObjectQuery($"SELECT * FROM Win32_ShadowCopy WHERE ID = '{EscapeWqlString(shadowId)}'"));
                using var results = searcher.Get();
                foreach (ManagementObject shadow in results)
                {
                    var deviceObject = Convert.ToString(shadow["DeviceObject"]) ?? string.Empty;
                    if (string.IsNullOrWhiteSpace(deviceObject))
                        continue;

                    // Gives the device path a trailing backslash, in the same form as
                    // normalizedVolume.
                    if (!deviceObject.EndsWith("\\", StringComparison.Ordinal))
                        deviceObject += "\\";

                    LoggingProvider.LogInfo($"VSS Created: {shadowId} for volume {normalizedVolume}");
                    // The first matching shadow with a non-blank DeviceObject is returned;
                    // instances without one are skipped.
                    return new VssSnapshot(shadowId, normalizedVolume, deviceObject);
                }

                throw new InvalidOperationException(
                    $"VSS snapshot for {normalizedVolume} was created but the device path could not be resolved.");
            }
            catch (ManagementException wmiEx)
            {
                // WMI failures are logged, then rethrown as InvalidOperationException with the WMI
                // error code shown both as a name and as 8-digit hex, keeping the original as the
                // inner exception.
                LoggingProvider.LogException(wmiEx, "VssSnapshotService_Create:" + normalizedVolume);

                throw new InvalidOperationException(
                    $"Windows could not initialize VSS for {normalizedVolume}. " +
                    $"WMI status: {wmiEx.ErrorCode} (0x{((int)wmiEx.ErrorCode):X8}). " +
                    "ElbeVex must run as an installed Windows service (LocalSystem) or from an elevated Administrator process.",
                    wmiEx);
            }
            catch (Exception ex)
            {
                LoggingProvider.LogException(ex, "VssSnapshotService_Create:" + normalizedVolume);
                // Also catches the InvalidOperationExceptions thrown inside the try block, logging
                // each one before rethrowing it unchanged.
                throw;
            }
        }

        /// <summary>
        /// Passes for the LocalSystem account or for a principal in the Administrators role. Under
        /// UAC, that role check is true only for an elevated token.
        /// </summary>
        private static void EnsureElevatedProcess()
        {
            using var identity = WindowsIdentity.GetCurrent();
            var principal = new WindowsPrincipal(identity);
            var isSystem = identity.User?.IsWellKnown(WellKnownSidType.LocalSystemSid) == true;
            var isAdmin = principal.IsInRole(WindowsBuiltInRole.Administrator);

            if (!isSystem && !isAdmin)
            {
                throw new InvalidOperationException(
                    "VSS requires elevation, but ElbeVex is running without an elevated token. " +
                    "Install and start the ElbeVex Windows service, or run the service executable as Administrator.");
            }
        }

        /// <summary>
        /// Returns true for a blank ID, when no shadow matches, and after deleting; it returns
        /// false only when WMI throws.
        /// </summary>
        public bool DeleteSnapshot(string snapshotId)
        {
            if (string.IsNullOrWhiteSpace(snapshotId))
                return true;

            try
            {
                var options = new ConnectionOptions
                {
                    EnablePrivileges = true,
                    Impersonation = ImpersonationLevel.Impersonate
                };

                var scope = new ManagementScope("\\\\.\\root\\cimv2", options);
                scope.Connect();

                using var searcher = new ManagementObjectSearcher(
                    scope,
                    new ObjectQuery($"SELECT * FROM Win32_ShadowCopy WHERE ID = '{EscapeWqlString(snapshotId)}'"));
                using var results = searcher.Get();

                var deleted = false;
                // Deletes every instance the ID query returns and records whether any were found.
                foreach (ManagementObject shadow in results)
                {
                    deleted = true;
                    shadow.Delete();
                    LoggingProvider.LogInfo($"VSS Purged: {snapshotId}");
                }

                if (!deleted)
                    LoggingProvider.LogInfo($"VSS snapshot already absent: {snapshotId}");

                return true;
            }
            catch (Exception ex)
            {
                LoggingProvider.LogException(ex, "VssSnapshotService_Delete:" + snapshotId);
                return false;
            }
        }

        /// <summary>
        /// Backslashes are doubled before quotes are escaped, so the backslash added before a quote
        /// is not doubled again; for example a'b becomes a\'b.
        /// </summary>
        private static string EscapeWqlString(string value)
        {
            return value.Replace("\\", "\\\\").Replace("'", "\\'");
        }
    }

    /// <summary>
    /// Immutable result of CreateSnapshot: SnapshotId is the value DeleteSnapshot expects, and
    /// VolumeRoot and DeviceObject both end with a backslash.
    /// </summary>
    public sealed class VssSnapshot
    {
        public VssSnapshot(string snapshotId, string volumeRoot, string deviceObject)
        {
            SnapshotId = snapshotId;
            VolumeRoot = volumeRoot;
            DeviceObject = deviceObject;
        }

        public string SnapshotId { get; }
        public string VolumeRoot { get; }
        public string DeviceObject { get; }
    }
}
