/*
 * Reads DeleteLogs rows whose ID lies in a window beginning at a start ID.
 */
using System.Collections.Generic;
using Data.Models;

namespace Data.Queries.DeleteLogs
{
    public class GetNextDeleteLogsFromId : IQuery<IEnumerable<DeleteLog>>
    {
        private readonly long _startIndex;
        private readonly int _maxRecords;

        public GetNextDeleteLogsFromId(long startIndex, int maxRecords)
        {
            _startIndex = startIndex;
            _maxRecords = maxRecords;
        }

        public IEnumerable<DeleteLog> Execute(ISession session)
        {
            // EndIndex is startIndex + maxRecords - 1, inclusive at both ends. Start 500 with max
            // 20 covers IDs 500 to 519, so missing IDs yield fewer rows.
            return session.Query<DeleteLog>("SELECT ID AS Id, Hostname AS Host, User, Path, CommonID AS CommonId, DateOfRecord AS Time FROM DeleteLogs WHERE ID BETWEEN @StartIndex AND @EndIndex", new {StartIndex = _startIndex, EndIndex = _startIndex + _maxRecords - 1});
        }
    }
}
