/*
 * Reads up to a set number of PrintLogs rows, with document, printer and page details, whose
 * CommonID is at or above a start value.
 */
using System.Collections.Generic;
using Data.Models;

namespace Data.Queries.PrintLogs
{
    public class GetNextPrintLogsFromCommonID : IQuery<IEnumerable<PrintLog>>
    {
        private readonly long _startIndex;
        private readonly int _maxRecords;

        public GetNextPrintLogsFromCommonID(long startIndex, int maxRecords)
        {
            _startIndex = startIndex;
            _maxRecords = maxRecords;
        }

        public IEnumerable<PrintLog> Execute(ISession session)
        {
            // LIMIT counts rows, not CommonID values. There is no ORDER BY, so which rows fill the
            // batch is left to the database.
            return session.Query<PrintLog>("SELECT ID AS Id, Hostname AS Host, User, DocumentTitle, Printer, ColourMono, Copies, Pages, PaperSize, CommonID AS CommonId, DateOfRecord AS Time FROM PrintLogs WHERE CommonID >= @StartIndex LIMIT @MaxRecords", new{StartIndex = _startIndex, MaxRecords = _maxRecords});
        }
    }
}
