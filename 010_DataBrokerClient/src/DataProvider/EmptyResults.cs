using System.Collections.Generic;
using System.Linq;

namespace DataBrokerClient.DataProvider
{
    /// <summary>
    /// An <see cref="IReportResults"/> with the columns of the source results
    /// and a single row of empty values.
    /// </summary>
    public class EmptyResults : IReportResults
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="EmptyResults"/> class.
        /// </summary>
        /// <param name="results">The results to copy dimensions from.</param>
        public EmptyResults(IReportResults results)
        {
            Columns = results.Columns;
            Rows = new[]
            {
                new ResultRow(new object[results.Columns.Count()])
            };
        }

        /// <summary>
        /// The names of the columns from the query.
        /// </summary>
        public IEnumerable<string> Columns { get; }

        /// <summary>
        /// Each element of this enumerable represents a single row of data.
        /// </summary>
        public IEnumerable<IResultRow> Rows { get; }
    }
}
