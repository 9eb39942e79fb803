/*
 * Creates a directory if it is missing and, on Windows, gives it allow rules granting LocalSystem
 * and Administrators full control and Users modify rights, inherited by subfolders and files. On
 * other systems it only creates the directory. For a directory that already exists, the same three
 * rules are added to its current ACL, and any failure is logged and swallowed. For a new
 * directory, missing parents are created first by recursion, each with the same ACL, and creation
 * errors are logged and rethrown.
 */
using Microsoft.Extensions.Logging;
using System;
using System.IO;
using System.Runtime.Versioning;
using System.Security.AccessControl;
using System.Security.Principal;

namespace ElbeVex.Service;

public static class SecureServiceDirectoryProvisioner
{
    public static void EnsureDirectoryWithAccess(string path, ILogger logger, string resourceDescription)
    {
        if (string.IsNullOrWhiteSpace(path))
        {
            throw new ArgumentException("Path is required.", nameof(path));
        }

        if (logger == null)
        {
            throw new ArgumentNullException(nameof(logger));
        }

        // Off Windows no ACL is applied and nothing is logged; CreateDirectory also builds any
        // missing parents.
        if (!OperatingSystem.IsWindows())
        {
            Directory.CreateDirectory(path);
            return;
        }

        // An existing directory never causes a throw here, because permission failures are handled
        // inside EnsureFolderPermissions.
        if (Directory.Exists(path))
        {
            EnsureFolderPermissions(path, logger, resourceDescription);
            return;
        }

        try
        {
            // For C:\a\b\c with only C:\a present, the recursion first creates C:\a\b, then
            // C:\a\b\c is created below. A drive root such as C:\ yields null, which ends the
            // recursion.
            string? parent = Path.GetDirectoryName(path);
            if (!string.IsNullOrWhiteSpace(parent) && !Directory.Exists(parent))
            {
                EnsureDirectoryWithAccess(parent, logger, resourceDescription);
            }

            DirectorySecurity security = BuildDirectorySecurity();
            var directoryInfo = new DirectoryInfo(path);
            // The security descriptor is applied as the folder is created, so the folder never
            // exists without these rules.
            directoryInfo.Create(security);
            logger.LogDebug("Created {ResourceDescription} with ACLs: {Path}", resourceDescription, path);
        }
        catch (UnauthorizedAccessException ex)
        {
            logger.LogError(ex, "Access denied while creating {ResourceDescription} {Path}. Elevated installation or ACL pre-creation may be required.", resourceDescription, path);
            throw;
        }
        catch (Exception ex)
        {
            logger.LogError(ex, "Failed to create {ResourceDescription} {Path}.", resourceDescription, path);
            throw;
        }
    }

    private static DirectorySecurity BuildDirectorySecurity()
    {
        var security = new DirectorySecurity();

        var system = new SecurityIdentifier(WellKnownSidType.LocalSystemSid, null);
        var admins = new SecurityIdentifier(WellKnownSidType.BuiltinAdministratorsSid, null);
        var users = new SecurityIdentifier(WellKnownSidType.BuiltinUsersSid, null);
        var inheritance = InheritanceFlags.ContainerInherit | InheritanceFlags.ObjectInherit;

        // Leaving protection off keeps the parent's inheritable entries in effect alongside the
        // rules below. preserveInheritance only matters when protection is on.
        security.SetAccessRuleProtection(isProtected: false, preserveInheritance: true);
        security.AddAccessRule(new FileSystemAccessRule(system, FileSystemRights.FullControl, inheritance, PropagationFlags.None, AccessControlType.Allow));
        security.AddAccessRule(new FileSystemAccessRule(admins, FileSystemRights.FullControl, inheritance, PropagationFlags.None, AccessControlType.Allow));
        // Modify lets Users read, write and delete, but not change permissions or take ownership.
        security.AddAccessRule(new FileSystemAccessRule(users, FileSystemRights.Modify, inheritance, PropagationFlags.None, AccessControlType.Allow));

        return security;
    }

    private static void EnsureFolderPermissions(string path, ILogger logger, string resourceDescription)
    {
        try
        {
            var directoryInfo = new DirectoryInfo(path);
            DirectorySecurity security = directoryInfo.GetAccessControl();

            var system = new SecurityIdentifier(WellKnownSidType.LocalSystemSid, null);
            var admins = new SecurityIdentifier(WellKnownSidType.BuiltinAdministratorsSid, null);
            var users = new SecurityIdentifier(WellKnownSidType.BuiltinUsersSid, null);
            var inheritance = InheritanceFlags.ContainerInherit | InheritanceFlags.ObjectInherit;

            // These rules change only the in-memory copy of the descriptor until SetAccessControl
            // writes it back.
            security.AddAccessRule(new FileSystemAccessRule(system, FileSystemRights.FullControl, inheritance, PropagationFlags.None, AccessControlType.Allow));
            security.AddAccessRule(new FileSystemAccessRule(admins, FileSystemRights.FullControl, inheritance, PropagationFlags.None, AccessControlType.Allow));
            security.AddAccessRule(new FileSystemAccessRule(users, FileSystemRights.Modify, inheritance, PropagationFlags.None, AccessControlType.Allow));

            directoryInfo.SetAccessControl(security);
        }
        catch (UnauthorizedAccessException ex)
        {
            // Lacking rights is expected for existing folders, so it is logged only at Debug and
            // the method continues.
            logger.LogDebug(ex, "Skipping ACL update for existing {ResourceDescription} {Path} due to insufficient privileges.", resourceDescription, path);
        }
        catch (Exception ex)
        {
            // Other failures are logged as warnings, and the caller proceeds with whatever ACL the
            // folder already has.
            logger.LogWarning(ex, "Failed to apply ACLs to existing {ResourceDescription} {Path}", resourceDescription, path);
        }
    }
}
