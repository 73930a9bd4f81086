/*
 * Reads up to a set number of DeleteLogs rows whose CommonID is at or above a start value.
 */
using System.Collections.Generic;
using Data.Models;

namespace Data.Queries.DeleteLogs
{
    public class GetNextDeleteLogsFromCommonID : IQuery<IEnumerable<DeleteLog>>
    {
        private readonly long _startIndex;
        private readonly int _maxRecords;

        public GetNextDeleteLogsFromCommonID(long startIndex, int maxRecords)
        {
            _startIndex = startIndex;
            _maxRecords = maxRecords;
        }

        public IEnumerable<DeleteLog> Execute(ISession session)
        {
            // Gaps in CommonID don't shrink the batch, because LIMIT counts rows. With no ORDER
            // BY, the database decides which rows fill it.
            return session.Query<DeleteLog>("SELECT ID AS Id, Hostname AS Host, User, Path, CommonID AS CommonId, DateOfRecord AS Time FROM DeleteLogs WHERE CommonID >= @StartIndex LIMIT @MaxRecords", new {StartIndex = _startIndex, MaxRecords = _maxRecords});
        }
    }
}
