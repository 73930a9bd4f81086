/*
 * Reads group links whose ID lies in a window starting at a given ID and that match a
 * ViolationLogs row by CommonId.
 */
using System.Collections.Generic;
using Data.Models;

namespace Data.Queries.CommonIdToGroups
{
    public class GetNextCommonIdToGroupForCapturesOnlyFromId : IQuery<IEnumerable<CommonIdToGroup>>
    {
        private readonly long _startIndex;
        private readonly int _maxRecords;

        public GetNextCommonIdToGroupForCapturesOnlyFromId(long startIndex, int maxRecords)
        {
            _startIndex = startIndex;
            _maxRecords = maxRecords;
        }

        public IEnumerable<CommonIdToGroup> Execute(ISession session)
        {
            // The window is inclusive, so start 40 with max 10 gives IDs 40 to 49.
            var endIndex = _startIndex + _maxRecords - 1;
            // There is no LIMIT, so the ID window is the only bound. A link matched by several
            // ViolationLogs rows repeats and can push the count past maxRecords, while links
            // without a match drop out.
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
                    GroupToCommonId.ID BETWEEN @StartIndex AND @EndIndex",
                new { StartIndex = _startIndex, EndIndex = endIndex});

            return results;
        }
    }
}
