/*
 * Reads up to a set number of GroupToCommonId links whose CommonID is at or above a start value,
 * using that table alone.
 */
using System.Collections.Generic;
using Data.Models;

namespace Data.Queries.CommonIdToGroups
{
    public class GetNextCommonIdToGroupFromCommonID : IQuery<IEnumerable<CommonIdToGroup>>
    {
        private readonly long _startIndex;
        private readonly int _maxRecords;

        public GetNextCommonIdToGroupFromCommonID(long startIndex, int maxRecords)
        {
            _startIndex = startIndex;
            _maxRecords = maxRecords;
        }

        public IEnumerable<CommonIdToGroup> Execute(ISession session)
        {
            // With no join, links for any CommonId count. With no ORDER BY, the database picks
            // which rows fill the limit.
            var results = session.Query<CommonIdToGroup>("SELECT ID, CommonId, GroupId FROM GroupToCommonId WHERE CommonID >= @StartIndex LIMIT @MaxRecords", new { StartIndex = _startIndex, MaxRecords = _maxRecords});

            return results;
        }
    }
}
