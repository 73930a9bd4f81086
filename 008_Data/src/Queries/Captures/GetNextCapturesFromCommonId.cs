/*
 * Reads up to a set number of ViolationLogs rows, with all columns, whose CommonId is at or above
 * a start value.
 */
using System.Collections.Generic;
using Data.Models;

namespace Data.Queries.Captures
{
    public class GetNextCapturesFromCommonId : IQuery<IEnumerable<Capture>>
    {
        private readonly long _startIndex;
        private readonly int _maxRecords;

        public GetNextCapturesFromCommonId(long startIndex, int maxRecords)
        {
            _startIndex = startIndex;
            _maxRecords = maxRecords;
        }

        public IEnumerable<Capture> Execute(ISession session)
        {
            // Since nothing orders the rows, rows sharing one CommonId may all land in the batch
            // or be split by the limit. A start above every CommonId returns nothing.
            var query =
                "SELECT " +
                    "* " +
                "FROM " +
                    "ViolationLogs " +
                "WHERE " +
                    "CommonId >= @StartIndex " +
                "LIMIT " +
                    "@MaxRecords";

            var results =  session.Query<Capture>(query, new  { StartIndex = _startIndex, MaxRecords = _maxRecords});

            return results;
        }
    }
}
