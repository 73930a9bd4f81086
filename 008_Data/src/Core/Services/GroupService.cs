/*
 * Reads groups through the injected IDatabase by running one query object per call, returning
 * either plain Group rows or GroupWithGuid rows.
 */
using System.Collections.Generic;
using Data.Models;
using Data.Queries.Groups;

namespace Data.Core.Services
{
    public class GroupService : IGroupService
    {
       
        private readonly IDatabase _database;

        public GroupService(IDatabase database)
        {
         
            _database = database;
        }

        /// <returns>A list of all Groups</returns>
        public IEnumerable<Group> GetAllGroups()
        {
            return _database.Query(new GetAllGroups());
        }

        public IEnumerable<GroupWithGuid> GetAllGroupsWithGuids()
        {
            return _database.Query(new GetAllGroupsWithGuids());
        }
    }
}
