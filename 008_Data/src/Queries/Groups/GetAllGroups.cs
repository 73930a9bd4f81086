/*
 * Reads every Groups row as Id, Name and Type, aliasing GroupName and GroupType to the Group
 * model's property names, with no filter.
 */
using System.Collections.Generic;
using Data.Models;

namespace Data.Queries.Groups
{
    public class GetAllGroups : IQuery<IEnumerable<Group>>
    {
        public IEnumerable<Group> Execute(ISession session)
        {
            return session.Query<Group>(@"
                SELECT
                    Id,
                    GroupName AS Name,
                    GroupType AS Type
                FROM
                    Groups");
        }
    }
}
