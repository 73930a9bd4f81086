/*
 * Reads group links tied to ViolationLogs rows whose link ID lies between a lowest index and the
 * end of a window, highest IDs first, capped at a row limit.
 */
using System.Collections.Generic;
using Data.Models;

namespace Data.Queries.CommonIdToGroups
{
    public class GetConciseNextCommonIdToGroupForCapturesOnlyFromId : IQuery<IEnumerable<CommonIdToGroup>>
    {
        private readonly long _startIndex;
        private readonly int _maxRecords;
        private readonly long _lowestIndex;

        public GetConciseNextCommonIdToGroupForCapturesOnlyFromId(long startIndex, int maxRecords, long lowestIndex)
        {
            _startIndex = startIndex;
            _maxRecords = maxRecords;
            _lowestIndex = lowestIndex;
        }

        public IEnumerable<CommonIdToGroup> Execute(ISession session)
        {
            // Only the upper bound comes from _startIndex; the lower bound is _lowestIndex. Start
            // 200, max 50 and lowest 1 give IDs 1 to 249, which are sorted downward and cut to 50.
            // That yields 249 down to 200 when each ID is present and matched once.
            var endIndex = _startIndex + _maxRecords - 1;
            var results = session.Query<CommonIdToGroup>(@"
                SELECT
                    GroupToCommonId.ID,
                    GroupToCommonId.CommonId,
                    GroupToCommonId.GroupId
                FROM
                    GroupToCommonId
                INNER JOIN
                    ViolationLogs
                ON
                    GroupToCommonId.CommonId = ViolationLogs.CommonId
                WHERE
                    GroupToCommonId.ID BETWEEN @FirstIndex AND @LastIndex
                ORDER BY
                    GroupToCommonId.ID DESC
                LIMIT
                    @RowLimit",
                new { FirstIndex = _lowestIndex, LastIndex = endIndex, RowLimit = _maxRecords});

            return results;
        }
    }
}
