/*
 * Reads group links for CommonIds that also appear in ViolationLogs, starting from a lowest
 * CommonID and taking the highest ones first, up to a row limit.
 */
using System.Collections.Generic;
using Data.Models;

namespace Data.Queries.CommonIdToGroups
{
    public class GetConciseNextCommonIdToGroupForCapturesOnlyFromCommonID : IQuery<IEnumerable<CommonIdToGroup>>
    {
        private readonly int _maxRecords;
        private readonly long _lowestIndex;

        /// <summary>
        /// Takes maxRecords before lowestIndex, the reverse of the argument order used by the other
        /// paging queries.
        /// </summary>
        public GetConciseNextCommonIdToGroupForCapturesOnlyFromCommonID(int maxRecords, long lowestIndex)
        {
            _maxRecords = maxRecords;
            _lowestIndex = lowestIndex;
        }

        public IEnumerable<CommonIdToGroup> Execute(ISession session)
        {
            // The inner join keeps only links with a matching ViolationLogs row and repeats a link
            // once per match. Sorting by CommonID descending and then cutting at RowLimit returns
            // the top end: a lowest index of 10, a limit of 3 and one link each at 10 to 30 gives
            // 30, 29 and 28.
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
                    GroupToCommonId.CommonID >= @FirstIndex
                ORDER BY
                    GroupToCommonId.CommonID DESC
                LIMIT
                    @RowLimit",
                new { FirstIndex = _lowestIndex, RowLimit = _maxRecords});

            return results;
        }
    }
}
