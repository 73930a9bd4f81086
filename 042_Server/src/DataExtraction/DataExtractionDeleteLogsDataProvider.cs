/*
 * Turns a lazily supplied sequence of delete logs into a table named delete_logs with six columns,
 * one row per log.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Data.Models;
using DataBrokerClient.DataProvider;
using Server.Reporting.ResultsProviders;

namespace Server.DataExtraction
{
    public class DataExtractionDeleteLogsDataProvider : IResultsProvider
    {
        private readonly Func<IEnumerable<DeleteLog>> _source;

        public DataExtractionDeleteLogsDataProvider(Func<IEnumerable<DeleteLog>> source)
        {
            _source = source;
        }

        public ReportResults GetResults()
        {
            // A null source yields EmptyResults instead of a table.
            if (_source == null)
                return ReportResults.EmptyResults;

            // Select is deferred, so logs are read only as rows are enumerated. Both id and
            // common_id carry CommonId, and time uses the same fixed format as captures.
            return new ReportResults("delete_logs",
                columns: new[] { "id", "host", "user", "path", "common_id", "time" },
                rows: _source().Select(deleteLog => new ResultRow(new object[] { deleteLog.CommonId, deleteLog.Host, deleteLog.User, deleteLog.Path, deleteLog.CommonId, deleteLog.Time.ToString("yyyy-MM-ddTHH:mm:ssZ") })));
        }
    }
}
