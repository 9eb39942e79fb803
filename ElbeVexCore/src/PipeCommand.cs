namespace ElbeVex.Core
{
    /// <summary>One request line on the command pipe.</summary>
    public class PipeCommand
    {
        public string Command { get; set; } = string.Empty;

        /// <summary>Bare text (a provider name or a job id) or a nested JSON object.</summary>
        public string? Payload { get; set; }
    }
}
