/*
 * Contract for reading all groups, either as Group or as GroupWithGuid records.
 */
using System.Collections.Generic;
using Data.Models;

namespace Data.Core.Services
{
    public interface IGroupService
    {
        IEnumerable<Group> GetAllGroups();
        IEnumerable<GroupWithGuid> GetAllGroupsWithGuids();
    }
}
