using System;

namespace ElbeVex.Core
{
    public class JobCompletedEvent
    {
        public string? JobName { get; set; }

        public Guid JobId { get; set; }

        public bool IsSuccess { get; set; }

        public bool IsCancelled { get; set; }

        public string? ErrorMessage { get; set; }

        public long TotalSize { get; set; }

        public long SourceSize { get; set; }

        public DateTime CompletionTime { get; set; }
    }
}
