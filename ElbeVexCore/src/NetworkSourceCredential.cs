namespace ElbeVex.Core
{
    public class NetworkSourceCredential
    {
        /// <summary>\\server\share the credential applies to.</summary>
        public string? ShareRoot { get; set; }

        public string? Username { get; set; }

        /// <summary>Output of MachineSecretProtector.ProtectToBase64.</summary>
        public string? PasswordEncrypted { get; set; }

        public string? Domain { get; set; }
    }
}
