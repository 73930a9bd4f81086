/*
 * Reads up to a set number of group links whose CommonID is at or above a start value and that
 * match a ViolationLogs row.
 */
using System.Collections.Generic;
using Data.Models;

namespace Data.Queries.CommonIdToGroups
{
    public class GetNextCommonIdToGroupForCapturesOnlyFromCommonID : IQuery<IEnumerable<CommonIdToGroup>>
    {
        private readonly long _startIndex;
        private readonly int _maxRecords;

        public GetNextCommonIdToGroupForCapturesOnlyFromCommonID(long startIndex, int maxRecords)
        {
            _startIndex = startIndex;
            _maxRecords = maxRecords;
        }

        public IEnumerable<CommonIdToGroup> Execute(ISession session)
        {
            // Columns are qualified with GroupToCommonId because ViolationLogs also has ID and
            // CommonId columns after the join. A link joined to two ViolationLogs rows appears
            // twice and counts twice toward the limit, and nothing orders the rows.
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
                    GroupToCommonId.CommonID >= @StartIndex
                LIMIT
                    @MaxRecords",
                new { StartIndex = _startIndex, MaxRecords = _maxRecords});

            return results;
        }
    }
}
