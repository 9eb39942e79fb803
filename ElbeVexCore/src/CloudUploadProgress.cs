namespace ElbeVex.Core
{
    public sealed class CloudUploadProgress
    {
        public CloudUploadProgress(string filePath, long totalBytes, long bytesTransferred, bool isCompleted, string? statusMessage = null)
        {
            FilePath = filePath;
            TotalBytes = totalBytes;
            BytesTransferred = bytesTransferred;
            IsCompleted = isCompleted;
            StatusMessage = statusMessage;
        }

        public string FilePath { get; }

        public long TotalBytes { get; }

        public long BytesTransferred { get; }

        public bool IsCompleted { get; }

        public string? StatusMessage { get; }
    }
}
