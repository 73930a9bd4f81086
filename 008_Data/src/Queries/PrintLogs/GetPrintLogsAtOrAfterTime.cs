/*
 * Reads every PrintLogs row recorded at or after a given time, with host, user, document, printer,
 * and copy, page and paper details.
 */
using System;
using System.Collections.Generic;
using Data.Models;

namespace Data.Queries.PrintLogs
{
    public class GetPrintLogsAtOrAfterTime : IQuery<IEnumerable<PrintLog>>
    {
        private readonly DateTime _time;

        public GetPrintLogsAtOrAfterTime(DateTime time)
        {
            _time = time;
        }

        public IEnumerable<PrintLog> Execute(ISession session)
        {
            // Hostname, CommonID and DateOfRecord are aliased to Host, CommonId and Time to match
            // PrintLog, and the other columns keep their names. There is no limit, so a far-past
            // time returns the whole table.
            return session.Query<PrintLog>(@"
                SELECT
                    ID AS Id,
                    Hostname AS Host,
                    User,
                    DocumentTitle,
                    Printer,
                    ColourMono,
                    Copies,
                    Pages,
                    PaperSize,
                    CommonID AS CommonId,
                    DateOfRecord AS Time
                FROM
                    PrintLogs
                WHERE
                    DateOfRecord >= @DateOfRecord", new { DateOfRecord = _time });
        }
    }
}
