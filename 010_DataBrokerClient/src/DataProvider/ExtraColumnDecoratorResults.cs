/*
 * Prepends one named column to existing results, with the same value in that position on every
 * row. Columns and Rows are lazy, so the source is re-read on each enumeration.
 */
using System.Collections.Generic;
using System.Linq;

namespace DataBrokerClient.DataProvider
{
    public class ExtraColumnDecoratorResults : IReportResults
    {
        public ExtraColumnDecoratorResults(string columnName, string columnData, IReportResults results)
        {
            Columns = new[] {columnName}.Concat(results.Columns);
            Rows = results.Rows.Select(row => new ExtraColumnDecoratorRow(columnData, row.Data));
        }

        public IEnumerable<string> Columns { get; }

        public IEnumerable<IResultRow> Rows { get; }
    }
}
