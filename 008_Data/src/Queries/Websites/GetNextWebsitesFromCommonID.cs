/*
 * Reads up to a set number of WebsiteLogs rows whose CommonID is at or above a start value.
 */
using System.Collections.Generic;
using Data.Models;

namespace Data.Queries.Websites
{
    public class GetNextWebsitesFromCommonID : IQuery<IEnumerable<Website>>
    {
        private readonly long _startIndex;
        private readonly int _maxRecords;

        public GetNextWebsitesFromCommonID(long startIndex, int maxRecords)
        {
            _startIndex = startIndex;
            _maxRecords = maxRecords;
        }

        public IEnumerable<Website> Execute(ISession session)
        {
            // The batch is bounded by LIMIT @MaxRecords rather than by an ID range, so gaps in
            // CommonID don't shrink it. With no ORDER BY, the database picks which rows fill it.
            return session.Query<Website>(
                        "SELECT Id, Hostname AS Host, User, URL, CommonId, DateOfRecord AS Time FROM WebsiteLogs WHERE CommonID >= @StartIndex LIMIT @MaxRecords",
                        new {StartIndex = _startIndex, EndIndex = _startIndex + _maxRecords - 1, MaxRecords = _maxRecords});
        }
    }
}
