/*
 * Reads the ID, CommonId and GroupId of every GroupToCommonId row into CommonIdToGroup objects,
 * linking each CommonId to a group, with no filter and no parameters.
 */
using System.Collections.Generic;
using Data.Models;

namespace Data.Queries.CommonIdToGroups
{
    public class GetAllCommonIdToGroups : IQuery<IEnumerable<CommonIdToGroup>>
    {
        public IEnumerable<CommonIdToGroup> Execute(ISession session)
        {
            var query =
                "SELECT " +
                    "ID, CommonId, GroupId " +
                "FROM " +
                    "GroupToCommonId";

            return session.Query<CommonIdToGroup>(query, null);
        }
    }
}
