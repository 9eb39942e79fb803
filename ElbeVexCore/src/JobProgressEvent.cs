using System;

namespace ElbeVex.Core
{
    public class JobProgressEvent
    {
        public Guid JobId { get; set; }

        public string? Phase { get; set; }

        public int Percent { get; set; }

        public string? Message { get; set; }

        public string? CurrentItem { get; set; }

        public long TotalSizeBytes { get; set; }

        public long SourceSizeBytes { get; set; }

        public bool AppendToLiveLog { get; set; }

        public double ThroughputBytesPerSecond { get; set; }

        public double? EstimatedSecondsRemaining { get; set; }
    }
}
