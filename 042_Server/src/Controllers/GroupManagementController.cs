/*
 * Guards group creation, sync and deletion with checks before handing off to dedicated services.
 * Create and sync accept only groups whose origin is Google, and the sync paths also require
 * Google Classroom to be enabled. Every route that changes groups requires the user to appear in
 * the console access rights. Create and sync reject non-Google requests before looking at the
 * user, while delete has no origin check at all.
 */
using SharedDataModels;
using ConnectionServiceClient;
using ApiResponse = ConnectionServiceClient.ApiResponse;
using Server.Services.GroupServices;
using Server.Services;
using System.Collections.Generic;
using System.Linq;
using ApplicationDataDLL;

namespace Server.Controllers
{
    public class GroupManagementController
    {
        private readonly IAccessRightsService _accessRightsService;
        private readonly IGroupCreationService _groupCreationService;
        private readonly IGroupSyncService _groupSyncService;
        private readonly IGroupDeletionService _groupDeletionService;
        private readonly IGoogleClassroomController _googleClassroomController;

        public GroupManagementController(IAccessRightsService accessRightsService, IGroupCreationService groupCreationService, IGroupSyncService groupSyncService, IGroupDeletionService groupDeletionService, IGoogleClassroomController googleClassroomController)
        {
            _accessRightsService = accessRightsService;
            _groupCreationService = groupCreationService;
            _groupSyncService = groupSyncService;
            _groupDeletionService = groupDeletionService;
            _googleClassroomController = googleClassroomController;
        }

        [ConnectionServicePost("groups/create")]
        public ApiResponse CreateGroups(RequestContext context, GroupSyncRequest request)
        {
            if (NonGoogleGroupsArePresent(request))
            {
                return NonGoogleGroupCreationResponse();
            }

            if (!_accessRightsService.UserIsInConsoleAccessRights(context.User))
            {
                return UserNotInAccessRightsResponse();
            }

            // New groups are created with an empty access-rights list, and only the Response part
            // of the creation result is returned.
            return _groupCreationService.CreateGroups(request.Groups.ToList(), new List<clsAccessRight2>()).Response;
        }

        [ConnectionServicePost("groups/sync")]
        public ApiResponse SyncGroups(RequestContext context, GroupSyncRequest request)
        {
            // The plain sync route adds only the origin check and then takes the same path as
            // sync-google; calling sync-google directly skips the origin check.
            return NonGoogleGroupsArePresent(request)
                ? NonGoogleGroupCreationResponse()
                : SyncGoogleGroups(context, request);
        }
        
        [ConnectionServicePost("groups/sync-google")]
        public ApiResponse SyncGoogleGroups(RequestContext context, GroupSyncRequest request)
        {
            // The Classroom flag is checked first, so when it is off the caller gets the disabled
            // message whatever their access rights.
            if (_googleClassroomController.IsGoogleClassroomEnabled())
            {
                if (!_accessRightsService.UserIsInConsoleAccessRights(context.User))
                {
                    return UserNotInAccessRightsResponse();
                }

                return _groupSyncService.SyncGroups(request, context.User);
            }
            return ApiResponse.Failure("Google Classroom is disabled on this server", "ed-pro.errors.group-management.google-classroom-disabled");
        }

        [ConnectionServicePost("groups/delete")]
        public ApiResponse DeleteGroups(RequestContext context, IEnumerable<string> groupIdsToDelete)
        {
            if (!_accessRightsService.UserIsInConsoleAccessRights(context.User))
            {
                return UserNotInAccessRightsResponse();
            }

            // The ids go to the deletion service as given, with no origin or Classroom check.
            return _groupDeletionService.DeleteGroups(groupIdsToDelete);
        }

        private static bool NonGoogleGroupsArePresent(GroupSyncRequest request)
        {
            // Origin is compared ignoring case, so "google" or "GOOGLE" count as Google, while a
            // null or empty Origin counts as non-Google. An empty Groups list contains no
            // non-Google group and passes.
            return request.Groups.Any(g => !string.Equals(g.Origin, "Google", System.StringComparison.CurrentCultureIgnoreCase));
        }

        private static ApiResponse NonGoogleGroupCreationResponse()
        {
            return ApiResponse.Failure("Non-Google group creation is not currently supported.", "ed-pro.errors.group-management.non-google-not-supported");
        }

        private static ApiResponse UserNotInAccessRightsResponse()
        {
            return ApiResponse.Failure("Requesting user not found in console access rights.", "ed-pro.errors.group-management.user-not-in-cars");
        }
    }
}
