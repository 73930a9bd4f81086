using System.Collections.Generic;

namespace DataBrokerClient.DataProvider
{
    public class ReportResults : IReportResults
    {
        public ReportResults(string name, string[] columns, IEnumerable<ResultRow> rows) :
            this(ResultStatus.Ok, name, columns, rows)
        {
        }

        public ReportResults(ResultStatus status, string name, IEnumerable<string> columns, IEnumerable<ResultRow> rows)
        {
            Status = status;
            Name = name;
            Columns = columns;
            Rows = rows;
        }
        public ResultStatus Status { get; private set; }

        public string Name { get; private set; }
        /// <summary>
        /// The names of the columns from the query.
        /// </summary>
        public IEnumerable<string> Columns { get; private set; }

        /// <summary>
        /// Each element of this enumerable represents a single row of data.
        /// </summary>
        public IEnumerable<IResultRow> Rows { get; private set; }

        public static ReportResults EmptyResults => new ReportResults(ResultStatus.Error, "", new string[] {}, new ResultRow[] {});
    }
}
