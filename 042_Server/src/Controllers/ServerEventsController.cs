/*
 * Turns POST requests into event filters held by the ServerEventDispatcher, and removes filters by
 * id. Each add route fixes a filter type string and hands off to one of three helpers. The helpers
 * differ only in the access check and the filter items: client ids, a single group guid, or group
 * names. AddNewFilter is the common end point: it runs the supplied check first and, only if the
 * check passes, builds an EventFilter, registers it and answers with whatever filter the
 * dispatcher returns. A failed check produces the same unauthorized failure whichever route was
 * used.
 */
using ConnectionServiceClient;
using log4net;
using Server.ServerEventing;
using Server.Services;
using System;
using System.Linq;
using System.Reflection;

namespace Server.Controllers
{
    public class ServerEventsController
    {
        private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);
        private readonly ServerEventDispatcher _eventDispatcher;
        private readonly IAccessRightsService _accessRightsService;
        public ServerEventsController(ServerEventDispatcher eventDispatcher, IAccessRightsService accessRightsService)
        {
            _eventDispatcher = eventDispatcher;
            _accessRightsService = accessRightsService;
        }

        /// <summary>
        /// Group-name filters come in two types, the second being the id-only variant of the group
        /// member change event. Both check access by group name.
        /// </summary>
        [ConnectionServicePost("serverevents/AddGroupFilter")]
        public ApiResponse AddGroupFilter(RequestContext context, string filterId, string[] groupNames) =>
            AddFilter(context, filterId, groupNames, "GROUP_MEMBER_CHANGE");

        [ConnectionServicePost("serverevents/AddClientIdGroupFilter")]
        public ApiResponse AddClientIdGroupFilter(RequestContext context, string filterId, string[] groupNames) =>
            AddFilter(context, filterId, groupNames, "GROUP_MEMBER_CHANGE_ID_ONLY");


        [ConnectionServicePost("serverevents/AddClientEventFilter")]
        public ApiResponse AddClientEventFilter(RequestContext context, string filterId, string[] clientIds)
        {
            Log.InfoFormat($"AddClientEventFilter: " + filterId);
            // Resolves to the private overload, because the extra filter type argument selects it.
            return AddClientEventFilter(context, filterId, clientIds, "CLIENT_STATUS_CHANGE");
        }

        /// <summary>
        /// The group-status routes below differ only in the filter type string. Each one checks
        /// access to the single group guid it is given.
        /// </summary>
        [ConnectionServicePost("serverevents/AddGroupClientLockedStatus")]
        public ApiResponse AddGroupClientLockedStatus(RequestContext context, string filterId, string groupGuid)
        {
            Log.InfoFormat("AddGroupClientLockedStatus: For: " + groupGuid + ", Filter: " + filterId);
            return AddGroupGuidFilter(context, filterId, groupGuid, "GROUPS_CLIENTS_LOCKED_CHANGE");
        }

        [ConnectionServicePost("serverevents/AddGroupClientInternetDisabledStatus")]
        public ApiResponse AddGroupClientInternetDisabledStatus(RequestContext context, string filterId, string groupGuid)
        {
            Log.InfoFormat("AddGroupClientInternetDisabledStatus: For: " + groupGuid + ", Filter: " + filterId);
            return AddGroupGuidFilter(context, filterId, groupGuid, "GROUPS_CLIENTS_INTERNET_DISABLED_CHANGE");
        }

        [ConnectionServicePost("serverevents/AddGroupClientMonitoringDisabledStatus")]
        public ApiResponse AddGroupClientMonitoringDisabledStatus(RequestContext context, string filterId, string groupGuid)
        {
            Log.InfoFormat("AddGroupClientMonitoringDisabledStatus: For: " + groupGuid + ", Filter: " + filterId);
            return AddGroupGuidFilter(context, filterId, groupGuid, "GROUPS_CLIENTS_MONITORING_DISABLED_CHANGE");
        }

        [ConnectionServicePost("serverevents/AddGroupClientPrintingDisabledStatus")]
        public ApiResponse AddGroupClientPrintingDisabledStatus(RequestContext context, string filterId, string groupGuid)
        {
            Log.InfoFormat("AddGroupClientPrintingDisabledStatus: For: " + groupGuid + ", Filter: " + filterId);
            return AddGroupGuidFilter(context, filterId, groupGuid, "GROUPS_CLIENTS_PRINTING_DISABLED_CHANGE");
        }

        [ConnectionServicePost("serverevents/AddGroupClientRemovableMediaDisabledStatus")]
        public ApiResponse AddGroupClientRemovableMediaDisabledStatus(RequestContext context, string filterId, string groupGuid)
        {
            Log.InfoFormat("AddGroupClientRemovableMediaDisabledStatus: For: " + groupGuid + ", Filter: " + filterId);
            return AddGroupGuidFilter(context, filterId, groupGuid, "GROUPS_CLIENTS_REMOVABLE_MEDIA_DISABLED_CHANGE");
        }

        [ConnectionServicePost("serverevents/AddGroupClientSoundMutedStatus")]
        public ApiResponse AddGroupClientSoundMutedStatus(RequestContext context, string filterId, string groupGuid)
        {
            Log.InfoFormat("AddGroupClientSoundMutedStatus: For: " + groupGuid + ", Filter: " + filterId);
            return AddGroupGuidFilter(context, filterId, groupGuid, "GROUPS_CLIENTS_SOUND_MUTED_CHANGE");
        }

        /// <summary>
        /// Lesson events use lowercase hyphenated filter types that match their route names.
        /// </summary>
        [ConnectionServicePost("serverevents/lesson-started")]
        public ApiResponse AddLessonStartedEventSubscriber(RequestContext context, string filterId, string groupGuid)
        {
            Log.InfoFormat("AddLessonStartedEventSubscriber: For: " + groupGuid + ", Filter: " + filterId);
            return AddGroupGuidFilter(context, filterId, groupGuid, "lesson-started");
        }

        [ConnectionServicePost("serverevents/lesson-ended")]
        public ApiResponse AddLessonEndedEventSubscriber(RequestContext context, string filterId, string groupGuid)
        {
            Log.InfoFormat("AddLessonEndsEventSubscriber: For: " + groupGuid + ", Filter: " + filterId);
            return AddGroupGuidFilter(context, filterId, groupGuid, "lesson-ended");
        }

        /// <summary>
        /// A second route onto the same removal. Filter ids carry no type, so group filters and
        /// other filters are removed alike.
        /// </summary>
        [ConnectionServicePost("serverevents/RemoveGroupFilter")]
        public ApiResponse RemoveGroupFilter(string filterId) => RemoveEventFilter(filterId);

        [ConnectionServicePost("serverevents/RemoveEventFilter")]
        public ApiResponse RemoveEventFilter(string filterId)
        {
            Log.InfoFormat("RemoveEventFilter: {0}", filterId);
            _eventDispatcher.RemoveFilter(filterId);
            // The response echoes the requested filterId rather than anything from the dispatcher.
            return ApiResponse.Successful(filterId, "Success", "response.success");
        }

        private ApiResponse AddClientEventFilter(RequestContext context, string filterId, string[] clientIds, string filterType)
        {
            // The try also covers the access check and the dispatcher call inside AddNewFilter,
            // and any exception from them becomes an unauthorized failure.
            try
            {
                // Parsing is deferred: ids are parsed only when the access check enumerates this
                // sequence. A value such as "abc" throws FormatException inside the try and ends
                // as the unauthorized failure. A null clientIds throws at Select and ends the same
                // way.
                var clientDetails = clientIds.Select(id => new ClientDetails { Id = int.Parse(id) });

                // The raw string ids, not the parsed numbers, become the filter items.
                return AddNewFilter(() => _accessRightsService.CanAccessClients(context, clientDetails),
                    filterId, clientIds, filterType);
            }
            catch (Exception)
            {
                return ApiResponse.Failure(
                    "Unauthorized access",
                    "ed-pro.errors.server-events.unauthorized-access"
                );
            }
        }

        /// <summary>
        /// Checks the context's user against one group guid, which is wrapped in a one-element
        /// array as the only filter item.
        /// </summary>
        private ApiResponse AddGroupGuidFilter(RequestContext context, string filterId, string groupGuid, string filterType)
            => AddNewFilter(() => _accessRightsService.CanAccessGroup(context.User, groupGuid),
                filterId, new[] { groupGuid }, filterType);

        /// <summary>
        /// Group names serve as the access check input and, unchanged, as the filter items.
        /// </summary>
        private ApiResponse AddFilter(RequestContext context, string filterId, string[] groupNames, string filterType)
            => AddNewFilter(() => _accessRightsService.CanAccessGroups(context.User, groupNames),
                filterId, groupNames, filterType);

        /// <summary>
        /// The guard is a delegate, so each caller supplies its own check while the order stays
        /// fixed: nothing reaches the dispatcher unless the guard returns true.
        /// </summary>
        private ApiResponse AddNewFilter(Func<bool> accessGuard, string filterId, string[] filterItems, string filterType)
        {
            if (!accessGuard()) return ApiResponse.Failure(
                "Unauthorized access",
                "ed-pro.errors.server-events.unauthorized-access");

            var filter = new EventFilter { FilterId = filterId, FilterType = filterType, FilterItems = filterItems };
            // The log label is always "AddFilter", whichever route called.
            Log.InfoFormat("{0}: {1}", nameof(AddFilter), filter);
            // The dispatcher's return value replaces the local filter, so the response carries
            // what the dispatcher returned.
            filter = _eventDispatcher.AddFilter(filter);
            return ApiResponse.Successful(filter, "Success", "response.success");
        }
    }
}
