/*
 * Reads GroupToCommonId links whose ID lies in an inclusive window of maxRecords IDs starting at
 * startIndex.
 */
using System.Collections.Generic;
using Data.Models;

namespace Data.Queries.CommonIdToGroups
{
    public class GetNextCommonIdToGroupFromIndex : IQuery<IEnumerable<CommonIdToGroup>>
    {
        private readonly long _startIndex;
        private readonly int _maxRecords;

        public GetNextCommonIdToGroupFromIndex(long startIndex, int maxRecords)
        {
            _startIndex = startIndex;
            _maxRecords = maxRecords;
        }

        public IEnumerable<CommonIdToGroup> Execute(ISession session)
        {
            // Start 1 with max 100 reads IDs 1 to 100. Missing IDs make the batch smaller, and a
            // max of 0 puts the end below the start, so nothing comes back.
            var results = session.Query<CommonIdToGroup>("SELECT ID, CommonId, GroupId FROM GroupToCommonId WHERE ID BETWEEN @StartIndex AND @EndIndex",  new { StartIndex = _startIndex, EndIndex = _startIndex + _maxRecords - 1 });

            return results;
        }
    }
}
