using System;

namespace ElbeVex.Core
{
    public class CloudAccount
    {
        public string AccountId { get; set; } = string.Empty;

        public ProviderType ProviderType { get; set; }

        public string? Email { get; set; }

        public bool IsActive { get; set; }

        /// <summary>Token folder under the provider's token root (GoogleTokens or OneDriveTokens).</summary>
        public string? TokenFolderName { get; set; }

        public string? CredentialKey { get; set; }

        public DateTime LinkedOn { get; set; } = DateTime.UtcNow;

        public string EffectiveDisplayName => Email?.Trim() ?? string.Empty;

        /// <summary>Records the signed-in email once a sign-in has completed.</summary>
        public void FinalizeLink(string email)
        {
            Email = email?.Trim();
            LinkedOn = DateTime.UtcNow;
        }
    }
}
