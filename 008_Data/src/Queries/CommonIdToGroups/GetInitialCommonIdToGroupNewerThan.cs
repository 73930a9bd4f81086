/*
 * Reads at most a set number of GroupToCommonId links recorded at or after a given time, returning
 * ID, CommonId and GroupId.
 */
using System;
using System.Collections.Generic;
using Data.Models;

namespace Data.Queries.CommonIdToGroups
{
    public class GetInitialCommonIdToGroupNewerThan : IQuery<IEnumerable<CommonIdToGroup>>
    {
        private readonly DateTime _oldestTime;
        private readonly int _maxRecords;

        public GetInitialCommonIdToGroupNewerThan(DateTime oldestTime, int maxRecords)
        {
            _oldestTime = oldestTime;
            _maxRecords = maxRecords;
        }

        public IEnumerable<CommonIdToGroup> Execute(ISession session)
        {
            // With no ORDER BY, the database chooses which matching rows fill the limit.
            // DateOfRecord only filters the rows and is not returned.
            var query =
                "SELECT " +
                    "ID, CommonId, GroupId " +
                "FROM " +
                    "GroupToCommonId " +
                "WHERE " +
                    "DateOfRecord >= @DateOfRecord " +
                "LIMIT " +
                    "@MaxRecords";

            var results =  session.Query<CommonIdToGroup>(query, new  { DateOfRecord = _oldestTime, MaxRecords = _maxRecords});
            return results;
        }
    }
}
