using ApplicationDataDLL;
using Server.ModelConverters;
using ConnectionServiceClient;
using ApiResponse = ConnectionServiceClient.ApiResponse;
using SharedDataModels;
using System.Collections.Generic;
using System.Linq;

namespace Server.Services.GroupServices
{
    public interface IGroupCreationService
    {
        GroupCreationServiceResponseObject CreateGroups(List<Group> groups, List<clsAccessRight2> existingAccessRights);
    }
}
