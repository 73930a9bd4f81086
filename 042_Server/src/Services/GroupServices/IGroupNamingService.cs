using ApplicationDataDLL;
using ConnectionServiceClient;
using Group = SharedDataModels.Group;
using System;
using System.Collections.Generic;
using System.Linq;

namespace Server.Services.GroupServices
{
    public interface IGroupNamingService
    {
        void EnsureGroupsHaveUniqueNames(IEnumerable<Group> groups);
    }
}
