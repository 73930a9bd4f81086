/*
 * Reads every Groups row, like the plain group query, but also selects GroupGuid as Guid to fill
 * GroupWithGuid objects, with no filter.
 */
using System.Collections.Generic;
using Data.Models;

namespace Data.Queries.Groups
{
    public class GetAllGroupsWithGuids : IQuery<IEnumerable<GroupWithGuid>>
    {
        public IEnumerable<GroupWithGuid> Execute(ISession session)
        {
            return session.Query<GroupWithGuid>(@"
                SELECT
                    Id,
                    GroupName AS Name,
                    GroupType AS Type,
                    GroupGuid AS Guid
                FROM
                    Groups");
        }
    }
}
