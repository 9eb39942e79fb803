namespace ElbeVex.Core
{
    /// <summary>
    /// The licence server's validation reply, kept as sent in license.details; the snake_case
    /// members are its JSON keys. LicenseType and DaysLeft are filled in locally.
    /// </summary>
    public class ValidateResponse
    {
        public string? validation_status { get; set; }

        public string? message { get; set; }

        public string? expires_at { get; set; }

        public string? name { get; set; }

        public string? email { get; set; }

        public string? phone { get; set; }

        public string? city { get; set; }

        public string? district { get; set; }

        public string? state { get; set; }

        /// <summary>"Full", "Trial" or "None".</summary>
        public string? LicenseType { get; set; }

        public int DaysLeft { get; set; }
    }
}
