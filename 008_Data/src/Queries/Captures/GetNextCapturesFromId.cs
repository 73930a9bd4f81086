/*
 * Reads ViolationLogs rows, with all columns, whose ID lies in a window of maxRecords IDs
 * beginning at startIndex.
 */
using System.Collections.Generic;
using Data.Models;

namespace Data.Queries.Captures
{
    public class GetNextCapturesFromId : IQuery<IEnumerable<Capture>>
    {
        private readonly long _startIndex;
        private readonly int _maxRecords;

        public GetNextCapturesFromId(long startIndex, int maxRecords)
        {
            _startIndex = startIndex;
            _maxRecords = maxRecords;
        }

        public IEnumerable<Capture> Execute(ISession session)
        {
            var query =
                "SELECT " +
                "* FROM " +
                "ViolationLogs " +
                "WHERE " +
                "ID BETWEEN " +
                "@StartIndex AND " +
                "@EndIndex";
            // EndIndex is startIndex + maxRecords - 1, inclusive at both ends, so start 1 with 25
            // records gives IDs 1 to 25. A maxRecords of 0 puts the end below the start and
            // returns nothing.
            var results = session.Query<Capture>(query,new { StartIndex = _startIndex, EndIndex = _startIndex + _maxRecords - 1 });

            return results;
        }
    }
}
