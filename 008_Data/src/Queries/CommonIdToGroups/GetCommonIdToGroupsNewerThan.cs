/*
 * Reads GroupToCommonId links recorded at or after a given time.
 */
using System;
using System.Collections.Generic;
using Data.Models;

namespace Data.Queries.CommonIdToGroups
{
    public class GetCommonIdToGroupsNewerThan : IQuery<IEnumerable<CommonIdToGroup>>
    {
        private readonly DateTime _oldestTime;

        public GetCommonIdToGroupsNewerThan(DateTime oldestTime)
        {
            _oldestTime = oldestTime;
        }

        public IEnumerable<CommonIdToGroup> Execute(ISession session)
        {
            // DateOfRecord filters the rows but is not selected, so the returned objects carry
            // only ID, CommonId and GroupId. The >= includes rows stamped exactly at _oldestTime.
            var query =
                "SELECT " +
                    "ID, CommonId, GroupId " +
                "FROM " +
                    "GroupToCommonId " +
                "WHERE " +
                    "DateOfRecord >= @DateOfRecord";

            var results =  session.Query<CommonIdToGroup>(query, new  { DateOfRecord = _oldestTime});
            return results;
        }
    }
}
