using System;

namespace ElbeVex.Service
{
    /// <summary>
    /// A cloud storage operation failed. The provider's original exception is kept as
    /// <see cref="Exception.InnerException"/> so the failure classifier can read it.
    /// </summary>
    public class CloudStorageException : Exception
    {
        public CloudStorageException(string message, Exception? innerException)
            : base(message, innerException)
        {
        }

        public static CloudStorageException Wrap(Exception ex)
        {
            if (ex is CloudStorageException existing)
                return existing;

            return new CloudStorageException(ex?.Message ?? "Cloud storage operation failed.", ex);
        }
    }
}
