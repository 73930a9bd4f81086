/*
 * Builds CSV lines from report results: a header line joined from the column names, then one line
 * per row with each value escaped.
 */
using System.Collections.Generic;
using System.Linq;

namespace DataBrokerClient.DataProvider
{
    public static class ReportResultsConverter
    {
        public static string[] ToCsv(ReportResults results)
        {
            return new List<string>
            {
                string.Join(",", results.Columns)
            }.Concat(
                results.Rows.Select(r =>
                    string.Join(",", EscapeRowForCsv(r.Data))))
                .ToArray();
        }

        /// <summary>
        /// Row values must be non-null, because each one is converted with ToString before it is
        /// escaped.
        /// </summary>
        private static string[] EscapeRowForCsv(IEnumerable<object> data)
        {
            return data.Select(d => d.ToString().EscapeForCsv()).ToArray();
        }
    }
}
