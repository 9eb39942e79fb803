/*
 * Immutable result of BackupFailureClassifier: a category, its status and log message, and a
 * shorter tray message, all fixed at construction.
 */
namespace ElbeVex.Core
{
    public sealed class BackupFailureInfo
    {
        public BackupFailureInfo(BackupFailureCategory category, string userMessage, string notificationMessage)
        {
            Category = category;
            UserMessage = userMessage;
            NotificationMessage = notificationMessage;
        }

        public BackupFailureCategory Category { get; }

        public string UserMessage { get; }

        public string NotificationMessage { get; }
    }
}
