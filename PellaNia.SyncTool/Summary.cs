/*
 * Builds a plain-text report of one synchronization run from counters that callers set on the
 * properties. Each report line starts with the local time and a level: Warning when that line's
 * failure count is above zero, otherwise Info. The header and the closing line depend only on the
 * error flag, not on the counters.
 */
using System;
using System.Text;

namespace PellaNia.SyncTool
{
    class Summary
    {
        /// <summary>
        /// This flag alone picks the header and closing text, so nonzero failure counts with the
        /// flag false still end in "ALL OK".
        /// </summary>
        public bool ErrorsOccured { get; set; }

        public int SuccessfulProcessedResultCount { get; set; }
        public int UnsuccessfulProcessedResultCount { get; set; }
        public int UpdatedRecordCount { get; set; }
        public int InsertedRecordCount { get; set; }
        public int CreatedTaskCount { get; set; }
        public int NotCreatedTaskCount { get; set; }
        public int PublishedTaskCount { get; set; }
        public int NotPublishedTaskCount { get; set; }
        public int ProcessedDataListCount { get; set; }
        public int UnprocessedDataListCount { get; set; }
        public int NotUpdatedDataListCount { get; set; }
        public int UpdatedDataListCount { get; set; }
        public int DownloadedMappingCount { get; set; }

        public string GetSummary()
        {
            var summaryBuilder = new StringBuilder();
            summaryBuilder.AppendLine(ErrorsOccured ? "Synchronization run summary (errors occured):" : "Synchronization run summary (ALL OK):");
            // The total is the sum of both counts: 8 successful and 2 unsuccessful print "10
            // result(s) processed" at Warning level.
            summaryBuilder.AppendLine($"{DateTime.Now} {LogLevel(UnsuccessfulProcessedResultCount)}: {SuccessfulProcessedResultCount + UnsuccessfulProcessedResultCount} result(s) processed: {SuccessfulProcessedResultCount} successful, {UnsuccessfulProcessedResultCount} not successful");
            // Lines with no failure count pass zero, so they are always at Info level.
            summaryBuilder.AppendLine($"{DateTime.Now} {LogLevel(0)}: {UpdatedRecordCount} record(s) updated and {InsertedRecordCount} record(s) inserted");
            summaryBuilder.AppendLine($"{DateTime.Now} {LogLevel(NotCreatedTaskCount)}: {CreatedTaskCount + NotCreatedTaskCount} task record(s) from database processed: {CreatedTaskCount} successful, {NotCreatedTaskCount} not successful");
            summaryBuilder.AppendLine($"{DateTime.Now} {LogLevel(NotPublishedTaskCount)}: {PublishedTaskCount + NotPublishedTaskCount} task record(s) published: {PublishedTaskCount} successful, {NotPublishedTaskCount} not successful");
            summaryBuilder.AppendLine($"{DateTime.Now} {LogLevel(UnprocessedDataListCount)}: {ProcessedDataListCount + UnprocessedDataListCount} data list(s) processed: {ProcessedDataListCount} successful, {UnprocessedDataListCount} not successful");
            // The not-updated count is reported as lists that were already up to date, not as
            // failures.
            summaryBuilder.AppendLine($"{DateTime.Now} {LogLevel(0)}: {UpdatedDataListCount} data list(s) updated, {NotUpdatedDataListCount} data list(s) were up to date");
            summaryBuilder.AppendLine($"{DateTime.Now} {LogLevel(0)}: {DownloadedMappingCount} mapping definition(s) downloaded");
            // Append rather than AppendLine leaves no trailing newline. DateTime.Now is read once
            // per line, so timestamps within one report can differ.
            summaryBuilder.Append(ErrorsOccured ? $"{DateTime.Now} {LogLevelEnum.Warning}: Errors occured" : $"{DateTime.Now} {LogLevelEnum.Info}: ALL OK");
            return summaryBuilder.ToString();
        }

        /// <summary>
        /// Only positive counts give Warning; zero or negative give Info.
        /// </summary>
        private static LogLevelEnum LogLevel(int errorCount)
        {
            return errorCount > 0 ? LogLevelEnum.Warning : LogLevelEnum.Info;
        }
    }
}
