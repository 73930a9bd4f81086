/*
 * Contract for reading CommonIdToGroup mappings, either all of them or only those newer than a
 * given time.
 */
using System;
using System.Collections.Generic;
using Data.Models;

namespace Data.Core.Services
{
    public interface ICommonIdToGroupService
    {
        IEnumerable<CommonIdToGroup> GetAllCommonIdToGroups();
        IEnumerable<CommonIdToGroup> GetCommonIdToGroupsNewerThan(DateTime dateTime);
    }
}
