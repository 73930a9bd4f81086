/*
 * Keeps per-lesson state on groups: lesson-only allow and block website lists, and a record of
 * clients moved into or out of other groups during the lesson. Each public mutator selects groups
 * from the shared groups collection by GUID and skips any whose lesson is not active. It then
 * changes the lesson's sets and, only when a group was touched, sets ChangesNeedSaving and calls
 * SaveChanges once. LessonHasEnded clears all of this state without the active check. Lesson start
 * and end notifications are passed on to whatever handlers are assigned to the two delegate
 * properties.
 */
using ApplicationDataDLL;
using GarneRo.Core.Extensions;
using log4net;
using Server.Controllers;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;

namespace Server.Services
{
    public class LessonsService : ILessonsService
    {
        private static readonly ILog Log =
            LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

        private readonly clsGroups _groups;
        private readonly clsTaltetraSettings _settings;

        /// <summary>
        /// These are plain delegate properties, not events. OnLessonStarted and OnLessonEnded
        /// invoke them only when they are set, so with no handler assigned those calls do nothing.
        /// </summary>
        public Action<IEnumerable<string>> LessonStarted { get; set; }
        public Action<IEnumerable<string>> LessonEnded { get; set; }

        public LessonsService(clsGroups groups,
            clsTaltetraSettings settings)
        {
            _groups = groups;
            _settings = settings;
        }

        public void OnLessonStarted(IEnumerable<string> args)
        {
            LessonStarted?.Invoke(args);
        }

        public void OnLessonEnded(IEnumerable<string> args)
        {
            LessonEnded?.Invoke(args);
        }

        public void AddAllowListItems(string groupId,
            IEnumerable<AllowedWebsite> items)
        {
            // Items are reduced to their Item strings and materialised once, so the same list
            // feeds both the log line and the set union.
            var allItemNames = items.Select(i => i.Item).ToList();
            Log.InfoFormat(
                "AddAllowListItems: adding allow list items to lesson for group with guid: '{0}', " +
                "items [{1}]", groupId, string.Join(",", allItemNames));

            // Set inside the ForEach lambda when a matching group has an active lesson, even if
            // UnionWith adds nothing new. With no matching group or no active lesson it stays
            // false and nothing is saved.
            var changesMade = false;
            // Filters the whole groups collection rather than stopping at the first match, so
            // every group carrying this GUID is updated.
            _groups.Where(g => g.GroupGuid == groupId)
                .ForEach(g =>
                {
                    if (!IsLessonActive(g.Lesson))
                    {
                        return;
                    }

                    // The union keeps the set free of duplicates: adding "a" and "b" to an
                    // existing {"b"} yields {"a","b"}.
                    g.Lesson.AllowedWebsites.UnionWith(allItemNames);
                    changesMade = true;
                });

            if (!changesMade)
            {
                return;
            }

            // ChangesNeedSaving is set before SaveChanges is called, and the save runs once per
            // request after every matching group has been updated.
            _groups.ChangesNeedSaving = true;
            _groups.SaveChanges();
        }

        public void RemoveAllowListItems(string groupId,
            IEnumerable<AllowedWebsite> items)
        {
            var allItemNames = items.Select(i => i.Item).ToList();
            Log.InfoFormat(
                "RemoveAllowListItems: removing allow list items from lesson for " +
                "group with guid: '{0}', items [{1}]", groupId, string.Join(",", allItemNames));

            var changesMade = false;
            _groups.Where(g => g.GroupGuid == groupId)
                .ForEach(g =>
                {
                    if (!IsLessonActive(g.Lesson))
                    {
                        return;
                    }

                    // ExceptWith ignores names that are not present. Removing "c" from {"a","b"}
                    // leaves the set unchanged, yet it still counts as a change and triggers a
                    // save.
                    g.Lesson.AllowedWebsites.ExceptWith(allItemNames);
                    changesMade = true;
                });

            if (!changesMade)
            {
                return;
            }

            _groups.ChangesNeedSaving = true;
            _groups.SaveChanges();
        }

        public void RemoveAllAllowListItems(string groupId)
        {
            Log.InfoFormat("RemoveAllAllowListItems: removing all allow list items from lesson for " +
                "group with guid: '{0}'", groupId);

            var changesMade = false;
            _groups.Where(g => g.GroupGuid == groupId)
                .ForEach(g =>
                {
                    if (!IsLessonActive(g.Lesson))
                    {
                        return;
                    }

                    // Clears only the lesson's allowed list; the blocked list is left unchanged.
                    g.Lesson.AllowedWebsites.Clear();
                    changesMade = true;
                });

            if (!changesMade)
            {
                return;
            }

            _groups.ChangesNeedSaving = true;
            _groups.SaveChanges();
        }

        public void AddBlockListItems(string groupId,
            IEnumerable<BlockedWebsite> items)
        {
            // Mirrors AddAllowListItems, but targets the lesson's BlockedWebsites set.
            var allItemNames = items.Select(i => i.Item).ToList();
            Log.InfoFormat(
                "AddBlockListItems: adding block list items to lesson for group with guid: '{0}', " +
                "items [{1}]", groupId, string.Join(",", allItemNames));

            var changesMade = false;
            _groups.Where(g => g.GroupGuid == groupId)
                .ForEach(g =>
                {
                    if (!IsLessonActive(g.Lesson))
                    {
                        return;
                    }

                    g.Lesson.BlockedWebsites.UnionWith(allItemNames);
                    changesMade = true;
                });

            if (!changesMade)
            {
                return;
            }

            _groups.ChangesNeedSaving = true;
            _groups.SaveChanges();
        }

        public void RemoveBlockListItems(string groupId,
            IEnumerable<BlockedWebsite> items)
        {
            var allItemNames = items.Select(i => i.Item).ToList();
            Log.InfoFormat(
                "RemoveBlockListItems: removing block list items from lesson for group with" +
                " guid: '{0}', items [{1}]", groupId, string.Join(",", allItemNames));

            var changesMade = false;
            _groups.Where(g => g.GroupGuid == groupId)
                .ForEach(g =>
                {
                    if (!IsLessonActive(g.Lesson))
                    {
                        return;
                    }

                    // Same rules as the allow-list removal: unknown names are ignored and the save
                    // still happens for an active lesson.
                    g.Lesson.BlockedWebsites.ExceptWith(allItemNames);
                    changesMade = true;
                });

            if (!changesMade)
            {
                return;
            }

            _groups.ChangesNeedSaving = true;
            _groups.SaveChanges();
        }

        public void RemoveAllBlockListItems(string groupId)
        {
            Log.InfoFormat("RemoveAllBlockListItems: removing all block list items from lesson for " +
                "group with guid: '{0}'", groupId);

            var changesMade = false;
            _groups.Where(g => g.GroupGuid == groupId)
                .ForEach(g =>
                {
                    if (!IsLessonActive(g.Lesson))
                    {
                        return;
                    }

                    g.Lesson.BlockedWebsites.Clear();
                    changesMade = true;
                });

            if (!changesMade)
            {
                return;
            }

            _groups.ChangesNeedSaving = true;
            _groups.SaveChanges();
        }

        /// <summary>
        /// Uses | rather than ||, so all three clear-downs run even after the first one reports a
        /// change. With ||, the block list and membership records would be left in place whenever
        /// the allow list had been cleared. The combined flag then drives a single save.
        /// </summary>
        public void LessonHasEnded(string groupId)
        {
            Log.InfoFormat("LessonHasEnded: for group with guid: '{0}'", groupId);

            var changesMade = RemoveAllAllowListItemsWithoutLessonActiveCheck(groupId)
                | RemoveAllBlockListItemsWithoutLessonActiveCheck(groupId)
                | RemoveAllGroupMembershipChangesDuringLesson(groupId);

            if (changesMade)
            {
                _groups.ChangesNeedSaving = true;
                _groups.SaveChanges();
            }
        }

        /// <summary>
        /// Forgets the lesson's record of clients moved into and out of other groups. Returns true
        /// whenever any group matched the GUID, even if both dictionaries were already empty.
        /// </summary>
        private bool RemoveAllGroupMembershipChangesDuringLesson(string groupId)
        {
            // No need to check if lesson is still active.
            // This function is only called when a lesson ends.
            var changesMade = false;
            _groups.Where(g => g.GroupGuid == groupId)
                .ForEach(g =>
                {
                    g.Lesson.ClientsAddedToOtherGroups.Clear();
                    g.Lesson.ClientsRemovedFromOtherGroups.Clear();
                    changesMade = true;
                });
            return changesMade;
        }

        /// <summary>
        /// groupId names the group whose lesson records the change; groupIdWhereClientsAreAdded is
        /// the other group the clients joined. An empty clients array leaves changesMade false, so
        /// nothing is saved.
        /// </summary>
        public void AddClientsToGroup(string groupId,
            string groupIdWhereClientsAreAdded, ClientDetails[] clients)
        {
            Log.InfoFormat(
                "AddClientsToGroup: looking for active lesson for group with guid: '{0}'", groupId);

            var changesMade = false;
            _groups.Where(g => g.GroupGuid == groupId)
                .ForEach(g =>
                {
                    // Only an active lesson records membership changes; for an inactive lesson the
                    // call only writes a log line.
                    if (IsLessonActive(g.Lesson))
                    {
                        Log.InfoFormat(
                            "AddClientsToGroup: adding clients to" +
                            " group to active lesson for group with guid: '{0}', group added to '{1}', " +
                            "clients [{2}]", groupId, groupIdWhereClientsAreAdded,
                            string.Join(",", clients.Select(c => c.Id)));

                        clients.ForEach(client =>
                        {
                            ResolveAddedClientInLesson(groupIdWhereClientsAreAdded, g, client.Id);
                            changesMade = true;
                        });
                    }
                    else
                    {
                        Log.InfoFormat("AddClientsToGroup: no active lesson for group with guid: '{0}'", groupId);
                    }
                });

            if (!changesMade)
            {
                return;
            }

            _groups.ChangesNeedSaving = true;
            _groups.SaveChanges();
        }

        /// <summary>
        /// Counterpart of AddClientsToGroup; it records each removal through
        /// ResolveRemovedClientInLesson.
        /// </summary>
        public void RemoveClientsFromGroup(string groupId,
            string groupIdWhereClientsAreRemoved, ClientDetails[] clients)
        {
            Log.InfoFormat(
                "RemoveClientsFromGroup: looking for active lesson for group with guid: '{0}'", groupId);

            var changesMade = false;
            _groups.Where(g => g.GroupGuid == groupId)
                .ForEach(g =>
                {
                    if (IsLessonActive(g.Lesson))
                    {
                        Log.InfoFormat(
                            "RemoveClientsFromGroup: removing clients from" +
                            " group to active lesson for group with guid: '{0}', " +
                            "group removed from '{1}', clients [{2}]", groupId, groupIdWhereClientsAreRemoved,
                            string.Join(",", clients.Select(c => c.Id)));

                        clients.ForEach(client =>
                        {
                            ResolveRemovedClientInLesson(groupIdWhereClientsAreRemoved, g, client.Id);
                            changesMade = true;
                        });
                    }
                    else
                    {
                        Log.InfoFormat("RemoveClientsFromGroup: no active lesson for group with guid: '{0}'", groupId);
                    }
                });

            if (!changesMade)
            {
                return;
            }

            _groups.ChangesNeedSaving = true;
            _groups.SaveChanges();
        }

        public TimeSpan GetDefaultLessonLength()
        {
            // The setting is in minutes, e.g. 45 becomes a 45-minute TimeSpan.
            return TimeSpan.FromMinutes(_settings.DefaultLessonLengthInMinutes);
        }

        /// <summary>
        /// Keeps the two dictionaries as net changes per other group. If the client was earlier
        /// recorded as removed from that group, the add cancels it. For example, with
        /// ClientsRemovedFromOtherGroups["B"] = {7}, adding client 7 to "B" removes 7, and since
        /// the set is now empty, key "B" is dropped. Otherwise the client goes into
        /// ClientsAddedToOtherGroups["B"], and the set is created on first use.
        /// </summary>
        private static void ResolveAddedClientInLesson(
            string groupIdWhereClientsAreAdded, clsGroup g, int clientId)
        {
            if (g.Lesson.ClientsRemovedFromOtherGroups.ContainsKey(groupIdWhereClientsAreAdded) &&
                g.Lesson.ClientsRemovedFromOtherGroups[groupIdWhereClientsAreAdded].Contains(clientId))
            {
                g.Lesson.ClientsRemovedFromOtherGroups[groupIdWhereClientsAreAdded].Remove(clientId);
                // An emptied set is removed, so the key disappears once every pending change for
                // that group has cancelled out.
                if (g.Lesson.ClientsRemovedFromOtherGroups[groupIdWhereClientsAreAdded].Count == 0)
                {
                    g.Lesson.ClientsRemovedFromOtherGroups.Remove(groupIdWhereClientsAreAdded);
                }
            }
            else if (g.Lesson.ClientsAddedToOtherGroups.ContainsKey(groupIdWhereClientsAreAdded))
            {
                // HashSet.Add ignores a client that is already recorded, so repeated adds leave a
                // single entry.
                g.Lesson.ClientsAddedToOtherGroups[groupIdWhereClientsAreAdded].Add(clientId);
            }
            else
            {
                g.Lesson.ClientsAddedToOtherGroups.Add(
                    groupIdWhereClientsAreAdded, new HashSet<int> { clientId });
            }
        }

        /// <summary>
        /// Mirror of ResolveAddedClientInLesson: a removal first cancels a recorded add for the
        /// same group and client. Otherwise it is recorded as a removal, e.g. removing client 3
        /// from "C" with no prior add gives ClientsRemovedFromOtherGroups["C"] = {3}.
        /// </summary>
        private static void ResolveRemovedClientInLesson(
            string groupIdWhereClientsAreRemoved, clsGroup g, int clientId)
        {
            if (g.Lesson.ClientsAddedToOtherGroups.ContainsKey(groupIdWhereClientsAreRemoved) &&
                g.Lesson.ClientsAddedToOtherGroups[groupIdWhereClientsAreRemoved].Contains(clientId))
            {
                g.Lesson.ClientsAddedToOtherGroups[groupIdWhereClientsAreRemoved].Remove(clientId);
                if (g.Lesson.ClientsAddedToOtherGroups[groupIdWhereClientsAreRemoved].Count == 0)
                {
                    g.Lesson.ClientsAddedToOtherGroups.Remove(groupIdWhereClientsAreRemoved);
                }
            }
            else if (g.Lesson.ClientsRemovedFromOtherGroups.ContainsKey(groupIdWhereClientsAreRemoved))
            {
                g.Lesson.ClientsRemovedFromOtherGroups[groupIdWhereClientsAreRemoved].Add(clientId);
            }
            else
            {
                g.Lesson.ClientsRemovedFromOtherGroups.Add(
                    groupIdWhereClientsAreRemoved, new HashSet<int> { clientId });
            }
        }

        /// <summary>
        /// Returns true whenever a group matched, whether or not its list held items, so
        /// LessonHasEnded saves whenever the group exists.
        /// </summary>
        private bool RemoveAllAllowListItemsWithoutLessonActiveCheck(string groupId)
        {
            // No need to check if lesson is still active.
            // This function is only called when a lesson ends.
            var changesMade = false;
            _groups.Where(g => g.GroupGuid == groupId)
                .ForEach(g =>
                {
                    g.Lesson.AllowedWebsites.Clear();
                    changesMade = true;
                });
            return changesMade;
        }

        private bool RemoveAllBlockListItemsWithoutLessonActiveCheck(string groupId)
        {
            // No need to check if lesson is still active.
            // This function is only called when a lesson ends.
            var changesMade = false;
            _groups.Where(g => g.GroupGuid == groupId)
                .ForEach(g =>
                {
                    g.Lesson.BlockedWebsites.Clear();
                    changesMade = true;
                });
            return changesMade;
        }

        /// <summary>
        /// A lesson counts as active only when it exists and its expiry is neither
        /// DateTime.MaxValue nor DateTime.MinValue. The expiry is not compared with the current
        /// time, so an expiry already in the past still counts as active.
        /// </summary>
        private static bool IsLessonActive(clsLesson lesson)
        {
            return lesson != null &&
                lesson.LessonExpiry != DateTime.MaxValue &&
                lesson.LessonExpiry != DateTime.MinValue;
        }
    }
}
