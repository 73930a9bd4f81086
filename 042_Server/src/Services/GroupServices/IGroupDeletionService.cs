using ApplicationDataDLL;
using Definitions;
using ConnectionServiceClient;
using System.Collections.Generic;
using System.Linq;

namespace Server.Services.GroupServices
{
    public interface IGroupDeletionService
    {
        ApiResponse DeleteGroups(IEnumerable<string> requestedGuids);
    }
}
