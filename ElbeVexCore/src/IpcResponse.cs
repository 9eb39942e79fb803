namespace ElbeVex.Core
{
    /// <summary>
    /// One reply line on the command pipe, or one event line on the event pipe, where Message
    /// names the event ("PROGRESS" or "COMPLETED") and Payload holds the event as JSON.
    /// </summary>
    public class IpcResponse
    {
        public bool Success { get; set; }

        public string? Message { get; set; }

        public string? Payload { get; set; }

        public bool HasPayload => !string.IsNullOrEmpty(Payload);
    }
}
