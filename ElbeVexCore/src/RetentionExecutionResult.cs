/*
 * Accumulates counts and messages from one retention cleanup pass and is the result type of
 * ICloudStorageService.EnforceRetentionAsync. Callers record each scanned item and each outcome;
 * the counters are independent, so nothing forces scanned to equal deleted plus failed plus
 * skipped. ToSummary formats the four counts and the policy days into one line.
 */
using System.Collections.Generic;

namespace ElbeVex.Core
{
    public sealed class RetentionExecutionResult
    {
        private readonly List<string> _messages = new();

        public RetentionExecutionResult(int retentionDays)
        {
            RetentionDays = retentionDays;
        }

        public int RetentionDays { get; }

        public int ScannedItems { get; private set; }

        public int DeletedItems { get; private set; }

        public int FailedItems { get; private set; }

        public int SkippedItems { get; private set; }

        public IReadOnlyList<string> Messages => _messages;

        /// <summary>
        /// True once any failure is recorded, even if other items were deleted.
        /// </summary>
        public bool HasFailures => FailedItems > 0;

        public void RecordScanned()
        {
            ScannedItems++;
        }

        public void RecordDeleted(string message)
        {
            DeletedItems++;
            AddMessage(message);
        }

        public void RecordFailed(string message)
        {
            FailedItems++;
            AddMessage(message);
        }

        public void RecordSkipped(string? message = null)
        {
            SkippedItems++;

            if (!string.IsNullOrWhiteSpace(message))
            {
                AddMessage(message);
            }
        }

        /// <summary>
        /// Null or whitespace messages are dropped while the counters still rise, so Messages can
        /// hold fewer entries than recorded items.
        /// </summary>
        public void AddMessage(string message)
        {
            if (!string.IsNullOrWhiteSpace(message))
            {
                _messages.Add(message);
            }
        }

        public string ToSummary()
        {
            // Example: 30 days, 10 scanned, 7 deleted, 1 failed, 2 skipped gives "Retention
            // cleanup (30 day policy): scanned 10, deleted 7, failed 1, skipped 2."
            return $"Retention cleanup ({RetentionDays} day policy): scanned {ScannedItems}, deleted {DeletedItems}, failed {FailedItems}, skipped {SkippedItems}.";
        }
    }
}
