/*
 * Reads ApplicationLogs rows whose CommonID is at or above a start value, capped at a set count.
 */
using System.Collections.Generic;
using Data.Models;

namespace Data.Queries.Applications
{
    public class GetNextApplicationsFromCommonID : IQuery<IEnumerable<Application>>
    {
        private readonly long _startIndex;
        private readonly int _maxRecords;

        public GetNextApplicationsFromCommonID(long startIndex, int maxRecords)
        {
            _startIndex = startIndex;
            _maxRecords = maxRecords;
        }

        public IEnumerable<Application> Execute(ISession session)
        {
            // Unlike the ID-window query, this uses a lower bound plus LIMIT, so gaps in CommonID
            // don't shrink the batch. With no ORDER BY, the database picks which rows fill it.
            return session.Query<Application>("SELECT ID AS Id, Hostname AS Host, User, Path, CommonID AS CommonId, DateOfRecord AS Time FROM ApplicationLogs WHERE CommonID >= @StartIndex LIMIT @MaxRecords", new{StartIndex = _startIndex, MaxRecords = _maxRecords});
        }
    }
}
