using System;
using System.Security.Cryptography;
using System.Text;

namespace ElbeVex.Core
{
    /// <summary>
    /// Protects NAS passwords with DPAPI in LocalMachine scope: the App (interactive user) protects,
    /// the Service (another account on the same machine) unprotects. Windows only.
    /// </summary>
    public static class MachineSecretProtector
    {
        private static readonly byte[] Entropy = Encoding.UTF8.GetBytes("ElbeVex.MachineSecretProtector");

        public static string ProtectToBase64(string? plainText)
        {
            if (string.IsNullOrEmpty(plainText))
                return string.Empty;

            if (!OperatingSystem.IsWindows())
                throw new PlatformNotSupportedException("Machine-bound secret protection requires Windows.");

            byte[] protectedBytes = ProtectedData.Protect(
                Encoding.UTF8.GetBytes(plainText),
                Entropy,
                DataProtectionScope.LocalMachine);

            return Convert.ToBase64String(protectedBytes);
        }

        public static string UnprotectFromBase64(string? protectedBase64)
        {
            if (string.IsNullOrWhiteSpace(protectedBase64))
                return string.Empty;

            if (!OperatingSystem.IsWindows())
                throw new PlatformNotSupportedException("Machine-bound secret protection requires Windows.");

            byte[] plainBytes = ProtectedData.Unprotect(
                Convert.FromBase64String(protectedBase64.Trim()),
                Entropy,
                DataProtectionScope.LocalMachine);

            return Encoding.UTF8.GetString(plainBytes);
        }
    }
}
