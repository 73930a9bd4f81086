/*
 * Reads up to a set number of SecurityLogs rows whose CommonID is at or above a start value.
 */
using System.Collections.Generic;
using Data.Models;

namespace Data.Queries.SecurityLogs
{
    public class GetNextSecurityLogsFromCommonID : IQuery<IEnumerable<SecurityLog>>
    {
        private readonly long _startIndex;
        private readonly int _maxRecords;

        public GetNextSecurityLogsFromCommonID(long startIndex, int maxRecords)
        {
            _startIndex = startIndex;
            _maxRecords = maxRecords;
        }

        public IEnumerable<SecurityLog> Execute(ISession session)
        {
            // Action and ExtraInfo are selected under their own names. With no ORDER BY, the
            // database chooses which matching rows fill the limit.
            return session.Query<SecurityLog>("SELECT ID AS Id, Hostname AS Host, User, Action, ExtraInfo, CommonID AS CommonId, DateOfRecord AS Time FROM SecurityLogs WHERE CommonID >= @StartIndex LIMIT @MaxRecords", new { StartIndex = _startIndex, MaxRecords = _maxRecords });
        }
    }
}
