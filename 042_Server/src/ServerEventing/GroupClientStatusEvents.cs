/*
 * Builds six group status event types: locked screens, internet, monitoring, printing, removable
 * media and sound. Each type pairs a built-in user group with a built-in computer group. When a
 * trigger reports changed groups, every pipeline first checks whether any of them is one of its
 * two built-in groups. It then reports the clients in those built-in groups that are also members
 * of the group whose GUID is the filter's first item. Every pipeline delegates to one shared
 * helper and differs only in its two built-in groups and its status label.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using ApplicationDataDLL;
using log4net;
using Server.Controllers;

namespace Server.ServerEventing
{
	/// <summary>
	/// Exposes the same registration as an extension method, so it can be called on the dispatcher
	/// directly.
	/// </summary>
	public static class GroupClientStatusEventsExtensions
	{
		public static void RegisterBuiltInGroupsEventPipelines(
			this ServerEventDispatcher dispatcher,
			IClientsInGroupsProvider groupsIndex,
			ref Action<IEnumerable<GroupsWithClients>> eventSource
		)
		{
			GroupClientStatusEvents.RegisterBuiltInGroupsEventPipeline(dispatcher, groupsIndex, ref eventSource);
		}
	}

	public class GroupClientStatusEvents
	{
		private static readonly ILog Log = LogManager.GetLogger(MethodInfo.GetCurrentMethod().DeclaringType);
		/// <summary>
		/// Status labels copied into the event payload's StatusType.
		/// </summary>
		public const string LockedScreens = "lockedscreens";
		public const string InternetDisabled = "internetdisabled";
		public const string PrintingDisabled = "printingdisabled";
		public const string SoundMuted = "soundmuted";
		public const string RemovableMediaDisabled = "removablemediadisabled";
		public const string MonitoringDisabled = "monitoringdisabled";

		/// <summary>
		/// Filter types; a subscriber's FilterType must equal one of these to receive that status.
		/// </summary>
		public const string LockedFilter = "GROUPS_CLIENTS_LOCKED_CHANGE";
		public const string InternetDisabledFilter = "GROUPS_CLIENTS_INTERNET_DISABLED_CHANGE";
		public const string MonitoringDisabledFilter = "GROUPS_CLIENTS_MONITORING_DISABLED_CHANGE";
		public const string PrintingDisabledFilter = "GROUPS_CLIENTS_PRINTING_DISABLED_CHANGE";
		public const string RemovableMediaDisabledFilter = "GROUPS_CLIENTS_REMOVABLE_MEDIA_DISABLED_CHANGE";
		public const string SoundMutedFilter = "GROUPS_CLIENTS_SOUND_MUTED_CHANGE";

		public static void RegisterBuiltInGroupsEventPipeline(
			ServerEventDispatcher dispatcher,
			IClientsInGroupsProvider groupsIndex,
			ref Action<IEnumerable<GroupsWithClients>> eventSource
		)
		{
			// Six registrations on one trigger delegate mean each firing queues six dispatch tasks
			// and runs the expired-filter purge six times. Each lambda captures groupsIndex so the
			// transformer fits the dispatcher's two-argument signature.
			dispatcher.RegisterEventClient<GroupsWithClients, GroupClientStatusData>(
				InternetDisabledFilter,
				itemTransformer: (s, f) => GroupsClientsInternetDisabledStatusPipeline(groupsIndex, s, f),
				ref eventSource
			);

			dispatcher.RegisterEventClient<GroupsWithClients, GroupClientStatusData>(
				LockedFilter,
				itemTransformer: (s, f) => GroupsClientsLockedStatusPipeline(groupsIndex, s, f),
				ref eventSource
			);

			dispatcher.RegisterEventClient<GroupsWithClients, GroupClientStatusData>(
				MonitoringDisabledFilter,
				itemTransformer: (s, f) => GroupsClientsMonitoringDisabledStatusPipeline(groupsIndex, s, f),
				ref eventSource
			);

			dispatcher.RegisterEventClient<GroupsWithClients, GroupClientStatusData>(
				PrintingDisabledFilter,
				itemTransformer: (s, f) => GroupsClientsPrintingDisabledStatusPipeline(groupsIndex, s, f),
				ref eventSource
			);

			dispatcher.RegisterEventClient<GroupsWithClients, GroupClientStatusData>(
				RemovableMediaDisabledFilter,
				itemTransformer: (s, f) => GroupsClientsRemovableMediaDisabledStatusPipeline(groupsIndex, s, f),
				ref eventSource
			);

			dispatcher.RegisterEventClient<GroupsWithClients, GroupClientStatusData>(
				SoundMutedFilter,
				itemTransformer: (s, f) => GroupsClientsSoundMutedStatusPipeline(groupsIndex, s, f),
				ref eventSource
			);
		}

		public static GroupClientStatusData GroupsClientsLockedStatusPipeline(
			IClientsInGroupsProvider groupsIndex,
			IEnumerable<GroupsWithClients> groupedClientsSource,
			IEnumerable<string> filterItems
		)
		{
			return GroupClientsInBuiltInGroupsPipeline(
				groupsIndex,
				groupedClientsSource,
				filterItems,
				BuiltInGroups.LockedScreensUsers,
				BuiltInGroups.LockedScreensComputers,
				LockedScreens
			);
		}

		public static GroupClientStatusData GroupsClientsInternetDisabledStatusPipeline(
			IClientsInGroupsProvider groupsIndex,
			IEnumerable<GroupsWithClients> groupedClientsSource,
			IEnumerable<string> filterItems
		)
		{
			return GroupClientsInBuiltInGroupsPipeline(
				groupsIndex,
				groupedClientsSource,
				filterItems,
				BuiltInGroups.InternetDisabledUsers,
				BuiltInGroups.InternetDisabledComputers,
				InternetDisabled
			);
		}

		public static GroupClientStatusData GroupsClientsPrintingDisabledStatusPipeline(
			IClientsInGroupsProvider groupsIndex,
			IEnumerable<GroupsWithClients> groupedClientsSource,
			IEnumerable<string> filterItems
		)
		{
			return GroupClientsInBuiltInGroupsPipeline(
				groupsIndex,
				groupedClientsSource,
				filterItems,
				BuiltInGroups.PrintingDisabledUsers,
				BuiltInGroups.PrintingDisabledComputers,
				PrintingDisabled
			);
		}

		public static GroupClientStatusData GroupsClientsSoundMutedStatusPipeline(
			IClientsInGroupsProvider groupsIndex,
			IEnumerable<GroupsWithClients> groupedClientsSource,
			IEnumerable<string> filterItems
		)
		{
			return GroupClientsInBuiltInGroupsPipeline(
				groupsIndex,
				groupedClientsSource,
				filterItems,
				BuiltInGroups.MutedSoundUsers,
				BuiltInGroups.MutedSoundComputers,
				SoundMuted
			);
		}

		public static GroupClientStatusData GroupsClientsRemovableMediaDisabledStatusPipeline(
			IClientsInGroupsProvider groupsIndex,
			IEnumerable<GroupsWithClients> groupedClientsSource,
			IEnumerable<string> filterItems
		)
		{
			return GroupClientsInBuiltInGroupsPipeline(
				groupsIndex,
				groupedClientsSource,
				filterItems,
				BuiltInGroups.RemovableMediaDisabledUsers,
				BuiltInGroups.RemovableMediaDisabledComputers,
				RemovableMediaDisabled
			);
		}

		public static GroupClientStatusData GroupsClientsMonitoringDisabledStatusPipeline(
			IClientsInGroupsProvider groupsIndex,
			IEnumerable<GroupsWithClients> groupedClientsSource,
			IEnumerable<string> filterItems
		)
		{
			return GroupClientsInBuiltInGroupsPipeline(
				groupsIndex,
				groupedClientsSource,
				filterItems,
				BuiltInGroups.MonitoringDisabledUsers,
				BuiltInGroups.MonitoringDisabledComputers,
				MonitoringDisabled
			);
		}
		private static GroupClientStatusData GroupClientsInBuiltInGroupsPipeline(
			IClientsInGroupsProvider groupsIndex,
			IEnumerable<GroupsWithClients> groupedClientsSource,
			IEnumerable<string> filterItems,
			BuiltInGroups builtInUserGroup,
			BuiltInGroups builtInComputerGroup,
			string statusType)
		{
			// Only the first filter item is used, and it is taken as the subscriber's group GUID.
			var groupGuid = filterItems.FirstOrDefault();

			// Materialised because the list is scanned twice, once for the built-in check and once
			// for the ids.
			var groupedClientsList = groupedClientsSource.ToList();

			var matchesBuiltInGroup = groupedClientsList.Any(
				c => c.Group.GroupGuid == clsBuiltInGroupGUIDS.GetBuiltInGroupGuid(builtInUserGroup)
				     || c.Group.GroupGuid == clsBuiltInGroupGUIDS.GetBuiltInGroupGuid(builtInComputerGroup)
			);

			// Null tells the dispatcher to send nothing when no changed group belongs to this
			// status.
			if (!matchesBuiltInGroup)
			{
				return null;
			}

			var builtInIds =
				groupedClientsList
					.Where(
						c =>
							c.Group.GroupGuid == clsBuiltInGroupGUIDS.GetBuiltInGroupGuid(builtInUserGroup) ||
							c.Group.GroupGuid == clsBuiltInGroupGUIDS.GetBuiltInGroupGuid(builtInComputerGroup)
					).SelectMany(r => r.Clients)
					.Select(c => c.ID);

			// This queries current membership from the index, not from the trigger's payload.
			var groupSpecificIds = 
				groupsIndex.GroupClientsWhere(g => g.GroupGuid == groupGuid).Select(c => c.ID);

			// Example: the locked-computers group holds clients 1, 2 and 3 and the subscriber's
			// group holds 2, 3 and 4, giving ClientIds [2,3] and ClientCount 2. Intersect also
			// removes duplicates, so a client in both the user and computer groups is counted
			// once.
			var ids = builtInIds.Intersect(groupSpecificIds);

			var clientIds = ids.ToArray();

			return new GroupClientStatusData
			{
				GroupGuid = groupGuid,
				StatusType = statusType,
				ClientCount = clientIds.Count(),
				ClientIds = clientIds
			};
		}
	}
}
