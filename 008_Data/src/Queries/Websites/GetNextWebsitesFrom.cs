/*
 * Reads WebsiteLogs rows whose ID lies in a window of maxRecords IDs starting at startIndex.
 */
using System.Collections.Generic;
using Data.Models;

namespace Data.Queries.Websites
{
    public class GetNextWebsitesFrom : IQuery<IEnumerable<Website>>
    {
        private readonly long _startIndex;
        private readonly int _maxRecords;

        public GetNextWebsitesFrom(long startIndex, int maxRecords)
        {
            _startIndex = startIndex;
            _maxRecords = maxRecords;
        }

        public IEnumerable<Website> Execute(ISession session)
        {
            // The window is inclusive, from startIndex to startIndex + maxRecords - 1, so start
            // 1000 with max 100 covers IDs 1000 to 1099. URL and CommonId keep their column names.
            return session.Query<Website>(
                "SELECT Id, Hostname AS Host, User, URL, CommonId, DateOfRecord AS Time FROM WebsiteLogs WHERE ID BETWEEN @StartIndex AND @EndIndex",
                new {StartIndex = _startIndex, EndIndex = _startIndex + _maxRecords - 1});
        }
    }
}
