/*
 * Reads SecurityLogs rows whose ID lies in an inclusive window of maxRecords IDs starting at
 * startIndex.
 */
using System.Collections.Generic;
using Data.Models;

namespace Data.Queries.SecurityLogs
{
    public class GetNextSecurityLogsFromId : IQuery<IEnumerable<SecurityLog>>
    {
        private readonly long _startIndex;
        private readonly int _maxRecords;

        public GetNextSecurityLogsFromId(long startIndex, int maxRecords)
        {
            _startIndex = startIndex;
            _maxRecords = maxRecords;
        }

        public IEnumerable<SecurityLog> Execute(ISession session)
        {
            // Start 1 with max 200 covers IDs 1 to 200. Gaps return fewer rows, and a max of 0
            // returns none because the end falls below the start.
            return session.Query<SecurityLog>("SELECT ID AS Id, Hostname AS Host, User, Action, ExtraInfo, CommonID AS CommonId, DateOfRecord AS Time FROM SecurityLogs WHERE ID BETWEEN @StartIndex AND @EndIndex",new {StartIndex = _startIndex, EndIndex = _startIndex + _maxRecords - 1});
        }
    }
}
