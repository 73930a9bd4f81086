/*
 * Deletes groups by GUID, and only groups whose origin is Google. DeleteGroups checks in order: an
 * empty or null request succeeds with nothing done. If any requested GUID matches a non-Google
 * server group, the whole request fails before anything is removed. Otherwise GUIDs that match no
 * non-built-in server group are set aside, and the rest go to the injector. A partial outcome
 * still returns a successful response that carries the unmatched GUIDs and a warning message.
 */
using ApplicationDataDLL;
using Definitions;
using ConnectionServiceClient;
using System.Collections.Generic;
using System.Linq;

namespace Server.Services.GroupServices
{
    public class GroupDeletionService : IGroupDeletionService
    {
        private readonly IClsGroups _groups;
        private readonly GroupsInjector _groupsInjector;

        private const string UnableToDeleteGroupsMessage = "Not all requested groups could be deleted";
        private const string UnableToDeleteGroupsMessageTranslationId = "ed-pro.errors.group-deletion.some-deletes-failed";

        public GroupDeletionService(IClsGroups groups, GroupsInjector groupsInjector)
        {
            _groups = groups;
            _groupsInjector = groupsInjector;
        }

        public ApiResponse DeleteGroups(IEnumerable<string> requestedGuids)
        {
            if (ThereAreNoIDs(requestedGuids)) return ApiResponse.Successful(null, "Success", "response.success");

            // This check runs against every server group, so a single non-Google match blocks the
            // deletion of the Google groups in the same request.
            if (AnyGuidsAreNotGoogleGroups(requestedGuids))
            {
                return ApiResponse.Failure("Non-Google group deletion is not currently supported",
                    "ed-pro.errors.group-deletion.non-google-not-supported");
            }

            var guidsNotFound = GetUndeletableGuids(requestedGuids).ToList();

            // E.g. request {a, x} where a is a Google group on the server and x is unknown: only a
            // is removed, and x comes back in the response.
            _groupsInjector.RemoveGroups(requestedGuids.Except(guidsNotFound));

            return BuildResponse(guidsNotFound);
        }

        private static bool ThereAreNoIDs(IEnumerable<string> requestedGuids) => requestedGuids == null || !requestedGuids.Any();

        private bool AnyGuidsAreNotGoogleGroups(IEnumerable<string> requestedGuids)
        {
            return _groups.CopyOfGroupList.Any(g => requestedGuids.Contains(g.GroupNameAndType.GroupGUID) &&
                                                    !(g.GroupNameAndType.GroupOrigin == GroupOrigin.Google));
        }

        private IEnumerable<string> GetUndeletableGuids(IEnumerable<string> guidDeletionList)
        {
            // The built-in All Users, All Computers and All Devices groups are left out of the
            // known set. A request naming one of them reports it as undeletable instead of
            // removing it.
            var serverGroupGuids = GetNonBuiltInGroupGuids();
            return GetMissingEntriesFromList(guidDeletionList, serverGroupGuids);
        }

        private IEnumerable<string> GetNonBuiltInGroupGuids()
        {
            return _groups.CopyOfGroupList
                .Where(g => !IsBuiltInGroup(g))
                .Select(g => g.GroupNameAndType.GroupGUID);
        }

        /// <summary>
        /// Keeps the request's order and returns each requested GUID that has no match among the
        /// server GUIDs.
        /// </summary>
        private static IEnumerable<string> GetMissingEntriesFromList(IEnumerable<string> guidDeletionList, IEnumerable<string> serverGroupGuids)
        {
            var knownGroups = guidDeletionList.Intersect(serverGroupGuids);
            return guidDeletionList.Where(g => !knownGroups.Contains(g));
        }

        private bool IsBuiltInGroup(clsGroup clsGroup)
        {
            return clsGroup.GroupNameAndType.GroupType == GroupType.AllUsers ||
                   clsGroup.GroupNameAndType.GroupType == GroupType.AllComputers ||
                   clsGroup.GroupNameAndType.GroupType == GroupType.AllDevices;
        }

        private static ApiResponse BuildResponse(List<string> guidsNotPresent)
        {
            return guidsNotPresent.Any()
                ? ApiResponse.Successful(guidsNotPresent, UnableToDeleteGroupsMessage, UnableToDeleteGroupsMessageTranslationId)
                : ApiResponse.Successful(null, "Success", "response.success");
        }
    }
}
