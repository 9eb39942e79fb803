/*
 * Opens a temporary authenticated connection to the server-and-share root of a UNC path and
 * cancels it in Dispose. The constructor does all the work: for a non-UNC path or with credentials
 * disabled the scope does nothing. Otherwise it checks its inputs, qualifies the username with the
 * domain and calls WNetAddConnection2, throwing on any failure. A scope that was constructed with
 * credentials enabled is therefore connected, and Dispose disconnects only what this instance
 * connected.
 */
using System;
using System.ComponentModel;
using System.IO;
using System.Runtime.InteropServices;

namespace ElbeVex.Service
{
    /// <summary>
    /// Establishes an optional temporary authenticated session to a UNC share using WNet Win32 APIs.
    /// </summary>
    public sealed class NetworkConnectionScope : IDisposable
    {
        private const int RESOURCETYPE_DISK = 0x00000001;
        private const int CONNECT_TEMPORARY = 0x00000004;
        private const int NO_ERROR = 0;
        private const int ERROR_SESSION_CREDENTIAL_CONFLICT = 1219;

        private readonly string _targetPath;
        private readonly string _shareRoot;
        private readonly bool _isUncPath;
        private readonly bool _attemptedConnection;
        private readonly bool _connected;
        private bool _disposed;

        public bool IsUncPath => _isUncPath;
        public string TargetPath => _targetPath;
        public string ShareRoot => _shareRoot;
        public bool IsConnected => _connected;

        public NetworkConnectionScope(
            string targetPath,
            bool enableCredentials,
            string? username = null,
            string? password = null,
            string? domain = null)
        {
            // A null path becomes empty, which IsUnc rejects, giving a no-op scope.
            _targetPath = (targetPath ?? string.Empty).Trim();
            _isUncPath = IsUnc(_targetPath);
            _shareRoot = _isUncPath ? ExtractShareRoot(_targetPath) : string.Empty;

            if (!_isUncPath)
            {
                _attemptedConnection = false;
                _connected = false;
                return;
            }

            if (!enableCredentials)
            {
                _attemptedConnection = false;
                _connected = false;
                return;
            }

            if (string.IsNullOrWhiteSpace(_shareRoot))
            {
                throw new InvalidOperationException(
                    "Unable to determine the network share root from the supplied UNC path.");
            }

            if (string.IsNullOrWhiteSpace(username))
            {
                throw new InvalidOperationException(
                    "NAS username is required when network credentials are enabled.");
            }

            // Only null is rejected; an empty password is passed through to the native call.
            if (password == null)
            {
                throw new InvalidOperationException(
                    "NAS password is required when network credentials are enabled.");
            }

            // E.g. user "backup" with domain "CORP" becomes "CORP\backup"; a null domain leaves
            // the user unchanged.
            var qualifiedUsername = BuildQualifiedUsername(username, domain);

            // No local name is set, so no drive letter is mapped; only the share root is
            // connected.
            var netResource = new NETRESOURCE
            {
                dwType = RESOURCETYPE_DISK,
                lpRemoteName = _shareRoot
            };

            // Set just before the call; if the call fails, the constructor throws and no instance
            // exists to dispose.
            _attemptedConnection = true;
            var result = WNetAddConnection2(
                ref netResource,
                password,
                qualifiedUsername,
                CONNECT_TEMPORARY);

            if (result == NO_ERROR)
            {
                _connected = true;
                return;
            }

            // 1219 gets its own message because the fix lies with the session that already exists,
            // not with these credentials.
            if (result == ERROR_SESSION_CREDENTIAL_CONFLICT)
            {
                throw new InvalidOperationException(
                    $"Windows already has an active network session to '{_shareRoot}' using different credentials. " +
                    "Disconnect the existing session or use a consistent account for this NAS destination.");
            }

            // Any other nonzero code puts the number and the system message into the exception
            // text.
            throw new IOExceptionWithWin32(
                $"Failed to establish authenticated access to network share '{_shareRoot}'.",
                result);
        }

        public void Dispose()
        {
            if (_disposed)
                return;

            // Set before any cleanup, so a second Dispose returns at once even if cancellation
            // fails.
            _disposed = true;

            if (!_attemptedConnection || !_connected || string.IsNullOrWhiteSpace(_shareRoot))
                return;

            try
            {
                // The force flag cancels even with open files on the share; the return code is
                // ignored.
                WNetCancelConnection2(_shareRoot, 0, true);
            }
            catch
            {
                // Never throw during cleanup.
            }
        }

        public static bool IsUnc(string path)
        {
            return !string.IsNullOrWhiteSpace(path) &&
                   path.Trim().StartsWith(@"\\", StringComparison.Ordinal);
        }

        public static string ExtractShareRoot(string uncPath)
        {
            if (!IsUnc(uncPath))
                return string.Empty;

            var normalized = uncPath.Trim();
            // Drops the leading two backslashes; e.g. "\\nas01\backups\daily" splits into nas01,
            // backups and daily, giving "\\nas01\backups".
            var trimmed = normalized.Substring(2);
            if (string.IsNullOrWhiteSpace(trimmed))
                return string.Empty;

            var parts = trimmed.Split(new[] { '\\' }, StringSplitOptions.RemoveEmptyEntries);
            // A bare server such as "\\nas01" has no share part and yields empty, which the
            // constructor rejects when credentials are enabled.
            if (parts.Length < 2)
                return string.Empty;

            var server = parts[0].Trim();
            var share = parts[1].Trim();

            if (string.IsNullOrWhiteSpace(server) || string.IsNullOrWhiteSpace(share))
                return string.Empty;

            return @"\\" + server + @"\" + share;
        }

        public static string BuildQualifiedUsername(string username, string domain)
        {
            var trimmedUser = (username ?? string.Empty).Trim();
            var trimmedDomain = (domain ?? string.Empty).Trim();

            if (string.IsNullOrWhiteSpace(trimmedUser))
                return string.Empty;

            if (trimmedUser.Contains("\\", StringComparison.Ordinal))
                return trimmedUser;

            if (trimmedUser.Contains("@", StringComparison.Ordinal))
                return trimmedUser;

            if (string.IsNullOrWhiteSpace(trimmedDomain))
                return trimmedUser;

            return trimmedDomain + @"\" + trimmedUser;
        }

        private sealed class IOExceptionWithWin32 : IOException
        {
            public int NativeErrorCode { get; }

            /// <summary>
            /// The message carries the numeric code and the system text from Win32Exception, so
            /// callers see both without reading NativeErrorCode.
            /// </summary>
            public IOExceptionWithWin32(string message, int nativeErrorCode)
                : base($"{message} Win32Error={nativeErrorCode} ({new Win32Exception(nativeErrorCode).Message})")
            {
                NativeErrorCode = nativeErrorCode;
            }
        }

        /// <summary>
        /// Field order and Unicode layout must match the native structure that WNetAddConnection2
        /// reads.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
        private struct NETRESOURCE
        {
            public int dwScope;
            public int dwType;
            public int dwDisplayType;
            public int dwUsage;

            [MarshalAs(UnmanagedType.LPWStr)]
            public string? lpLocalName;

            [MarshalAs(UnmanagedType.LPWStr)]
            public string? lpRemoteName;

            [MarshalAs(UnmanagedType.LPWStr)]
            public string? lpComment;

            [MarshalAs(UnmanagedType.LPWStr)]
            public string? lpProvider;
        }

        [DllImport("mpr.dll", CharSet = CharSet.Unicode)]
        private static extern int WNetAddConnection2(
            ref NETRESOURCE lpNetResource,
            string lpPassword,
            string lpUserName,
            int dwFlags);

        [DllImport("mpr.dll", CharSet = CharSet.Unicode)]
        private static extern int WNetCancelConnection2(
            string lpName,
            int dwFlags,
            [MarshalAs(UnmanagedType.Bool)] bool fForce);
    }
}
