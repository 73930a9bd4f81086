/*
 * Lists, in lower case and without duplicates, the users found in captures that the given user may
 * access. Group database ids come from joining every group against the user's accessible groups on
 * GUID. The ids are sent to the database in batches of 999, and the users from each batch are
 * merged into one sequence.
 */
using System.Collections.Generic;
using System.Linq;
using ApplicationDataDLL;
using Data;
using Data.Core.Services;
using Data.Models;
using Data.Queries;
using GarneRo.Core.Extensions;

namespace Server.Services
{
    public class UserAggregatorService : IUserAggregatorService
    {
        private IAccessRightsService Access { get; }
        private IDatabaseAggregator Database { get; }
        private IGroupService Groups { get; }

        public UserAggregatorService(IAccessRightsService access, IDatabaseAggregator database, IGroupService groups)
        {
            Access = access;
            Database = database;
            Groups = groups;
        }

        public IEnumerable<string> UsersWithCaptures(string user)
        {
            // For example, 2500 ids become queries of 999, 999 and 502 ids, and users "ABC" and
            // "abc" collapse into one "abc".
            return AccessibleGroupDatabaseIdsForUser(user)
                .Chunk(999)
                .SelectMany(PerformQuery)
                .Select(u => u.Value.User.ToLower()).Distinct();
        }

        private IEnumerable<DatabaseIndexed<UserEntity>> PerformQuery(IEnumerable<long> ids)
        {
            return Database.Query(new GetUsersFromAccessibleCaptures(ids));
        }

        private IEnumerable<long> AccessibleGroupDatabaseIdsForUser(string user)
        {
            return FilterNonAccessibleGroups(Groups.GetAllGroupsWithGuids(), Access.GetAccessibleGroups(user));
        }

        private static IEnumerable<long> FilterNonAccessibleGroups(IEnumerable<GroupWithGuid> groups,
            IEnumerable<clsGroup> accessibleGroups)
        {
            // This is an inner join, so groups with no accessible match drop out and only the ids
            // of matched groups are kept.
            return groups.Join(accessibleGroups, 
                group => group.Guid, 
                accessibleGroup => accessibleGroup.GroupNameAndType.GroupGUID, 
                (group, accessibleGroup) => group.Id);
        }
    }
}
