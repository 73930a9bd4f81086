/*
 * Runs a background thread that removes expired website allow and block lists and ends expired
 * lessons, then sleeps until the next expiry or minute boundary. On each pass, ExpiryCheck first
 * clears every policy whose AllowAndBlockListExpiryTime has passed. It then expires each group
 * lesson whose LessonExpiry has passed, removing the lesson's list items and undoing its group
 * membership changes through console commands. Clients get a REMOVEPOLICYITEM broadcast for
 * removed items, and the lessons service is told once per affected group. Between passes the
 * thread scans the shared policy and group collections for the earliest pending expiry, and
 * TestExpiryNow can cut that wait short.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Threading;
using ApplicationDataDLL;
using GarneRo.Core.Extensions;
using log4net;
using Server.Controllers;
using Server.Services;

namespace Server
{
    public class LessonExpirer : ILessonExpirer
    {
        private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);
        private const int MillisecondsInOneSecond = 1000;
        /// <summary>
        /// Sixty seconds plus 250 ms: the back-off after a failed check, and the offset used to
        /// wake just after each minute boundary.
        /// </summary>
        private const int SlightlyLongerThanOneMinuteInMilliseconds = 60250;
        private Thread _expiryThread;
        private readonly clsPolicies _policies;
        private readonly IMessageHandler _messageHandler;
        private readonly ILessonsService _lessonsService;
        private readonly IPolicyToGroupFinder _policyToGroupFinder;
        private readonly clsGroups _groups;
        private readonly ICloudActionLoggerService _auditLogger;
        private readonly IClients _clients;
        private readonly clsTaltetraSettings _settings;

        private const int StopWaiting = 0;
        private const int KeepWaiting = 1;
        /// <summary>
        /// Recorded as the user for every audit entry this class writes.
        /// </summary>
        private const string ExpiryAuditUser = "no user";
        private const string RemovePolicyItemCommand = "REMOVEPOLICYITEM";

        /// <summary>
        /// Holds KeepWaiting or StopWaiting. TestExpiryNow writes StopWaiting, and
        /// SleepUntilNextExpiryCheck swaps it back with Interlocked.Exchange.
        /// </summary>
        private int _keepWaiting = KeepWaiting;

        public LessonExpirer(clsPolicies policies, IMessageHandler handler,
            ILessonsService lessonsService, IPolicyToGroupFinder policyToGroupFinder,
            clsGroups groups, ICloudActionLoggerService auditLogger, IClients clients,
            clsTaltetraSettings settings)
        {
            _messageHandler = handler;
            _policies = policies;
            _lessonsService = lessonsService;
            _policyToGroupFinder = policyToGroupFinder;
            _groups = groups;
            _auditLogger = auditLogger;
            _clients = clients;
            _settings = settings;
        }

        public void StartThread()
        {
            Log.Info("Starting Policy Expiry Thread.");
            _expiryThread = new Thread(ExpirePoliciesWorker);
            _expiryThread.Start();
        }

        public void StopThread()
        {
            Log.Info("Stopping Policy Expiry Thread.");
            if (_expiryThread == null)
            {
                Log.Info("Not Stopping Policy Expiry Thread as it isn't running.");
                return;
            }

            // Abort raises ThreadAbortException inside the worker, and the outer catch in
            // ExpirePoliciesWorker absorbs it so the thread ends without an error log.
            _expiryThread.Abort();
        }

        /// <summary>
        /// Loops until aborted, running ExpiryCheck with the current UTC time and then sleeping. A
        /// failed check is logged and followed by an extra 60.25 s wait before the normal sleep, so
        /// a check that keeps failing does not spin.
        /// </summary>
        private void ExpirePoliciesWorker()
        {
            try
            {
                while (true)
                {
                    try
                    {
                        ExpiryCheck(DateTime.UtcNow);
                    }
                    catch (Exception e) when (!(e is ThreadAbortException))
                    {
                        Log.Error("Unexpected Exception during policy expiry check: " + e);
                        Thread.Sleep(SlightlyLongerThanOneMinuteInMilliseconds);
                    }
                    SleepUntilNextExpiryCheck();
                }
            }
            catch (ThreadAbortException)
            {
                // donothing reraised automatically by CLR
            }
            catch (Exception e)
            {
                Log.Info("Unexpected Exception in policy expiry thread: " + e);
            }
        }

        /// <summary>
        /// Takes the time as a parameter, so a check can run for any instant. Standalone policies
        /// are expired before lessons, and the group GUIDs from both steps are merged with
        /// duplicates dropped. The policies collection is flagged for saving only when a group was
        /// affected, and no save happens here. The lazy FindGroup lookups from the standalone step
        /// run at the ToList.
        /// </summary>
        public void ExpiryCheck(DateTime time)
        {
            var standaloneExpiries = ExpireStandaloneAllowAndBlockListPolicies(time);
            var lessonExpiries = ExpireLessons(time);

            var expiredGroups = standaloneExpiries.Concat(lessonExpiries).Distinct().ToList();

            if (expiredGroups.Any())
            {
                _policies.ChangesNeedSaving = true;
            }

            SendLessonEndEvents(expiredGroups);
        }

        private IEnumerable<string> ExpireLessons(DateTime time)
        {
            // Materialised so the GUIDs returned below still cover these groups after ExpireLesson
            // has cleared their Lesson. The test is inclusive: a lesson due exactly at time is
            // expired now.
            var expiredLessons = _groups.Where(group => group.Lesson != null && time >= group.Lesson.LessonExpiry)
                .ToList();

            expiredLessons.ForEach(ExpireLesson);

            return expiredLessons.Select(lesson => lesson.GroupGuid);
        }

        /// <summary>
        /// Every step before the null assignment reads group.Lesson, so the lesson must be cleared
        /// last. The group collection is then saved once for each expired lesson.
        /// </summary>
        private void ExpireLesson(clsGroup group)
        {
            Log.InfoFormat("Expiring lesson for group with guid: '{0}' with lesson expiry of: '{1:u}'", group.GroupGuid, group.Lesson.LessonExpiry);
            
            //  Remove the lesson based allow list items
            RemoveLessonBasedAllowAndBlockListItems(group);
            //  Ensure that clients get added back to other (staged) groups after the lesson has expired
            UndoClientsAddedToOtherGroupsDuringLesson(group.Lesson);
            //  Ensure that clients that were removed from other (staged) groups get added back after the lesson expires
            UndoClientsRemovedFromOtherGroupsDuringLesson(group.Lesson);

            //  Notify group that lesson has ended
            _lessonsService.LessonHasEnded(group.GroupGuid);

            group.Lesson = null;

            _groups.ChangesNeedSaving = true;
            _groups.SaveChanges();
        }

        private void RemoveLessonBasedAllowAndBlockListItems(clsGroup group)
        {
            Log.InfoFormat("Removing the following lesson based allow list items from group with guid: '{0}' items: '[{1}]'", group.GroupGuid, string.Join(",", group.Lesson.AllowedWebsites));
            Log.InfoFormat("Removing the following lesson based block list items from group with guid: '{0}' items: '[{1}]'", group.GroupGuid, string.Join(",", group.Lesson.BlockedWebsites));

            var allowListPolicy = AllowListPolicyForGroup(group.GroupGuid);
            // A missing policy or a null list gives an empty list, so auditing, saving and
            // notifying do nothing for that side. The policy name passed on may then be null, but
            // nothing is sent with it.
            var allowListItemsToBeRemoved = allowListPolicy?.AllowList == null ? new List<clsAllowListItem>() : RemoveLessonBasedAllowListItems(group, allowListPolicy);
            var blockListPolicy = BlockListPolicyForGroup(group.GroupGuid);
            var blockListItemsToBeRemoved = blockListPolicy?.BlockList == null ? new List<clsBlockListItem>() : RemoveLessonBasedBlockListItems(group, blockListPolicy);

            AuditAllowListItemRemoval(group, allowListItemsToBeRemoved);
            AuditBlockListItemRemoval(group, blockListItemsToBeRemoved);

            //  Only save changes to policies if an item has actually been removed,
            //  otherwise we'll be constantly saving policies even if no change has been made
            if(allowListItemsToBeRemoved.Any() || blockListItemsToBeRemoved.Any())
            {
                _policies.ChangesNeedSaving = true;
                _policies.SaveChanges();
            }
            
            NotifyClientsOfRemovePolicyItems(allowListItemsToBeRemoved, allowListPolicy?.PolicyName);
            NotifyClientsOfRemovePolicyItems(blockListItemsToBeRemoved, blockListPolicy?.PolicyName);
        }

        /// <summary>
        /// Removes every allow-list entry whose ItemName equals, by ordinal comparison, one of the
        /// lesson's AllowedWebsites, and returns the removed entries for auditing and notification.
        /// Example: list [a, b, a] with lesson sites [a] removes both a entries. The lock excludes
        /// only code that locks the same policy instance.
        /// </summary>
        private static List<clsAllowListItem> RemoveLessonBasedAllowListItems(clsGroup group, clsPolicy allowListPolicy)
        {
            List<clsAllowListItem> allowListitemsToBeRemoved;
            lock (allowListPolicy)
            {
                // Get a list of items to be removed
                allowListitemsToBeRemoved =
                    allowListPolicy.AllowList.FindAll(
                        allowListItem => group.Lesson.AllowedWebsites.Any(lessonItem => allowListItem.ItemName == lessonItem));

                // Remove items from policy
                allowListitemsToBeRemoved.ForEach(item => { allowListPolicy.AllowList.Remove(item); });
            }

            return allowListitemsToBeRemoved;
        }

        /// <summary>
        /// Same matching and removal as the allow-list version, applied to BlockList against the
        /// lesson's BlockedWebsites.
        /// </summary>
        private static List<clsBlockListItem> RemoveLessonBasedBlockListItems(clsGroup group, clsPolicy blockListPolicy)
        {
            List<clsBlockListItem> blockListItemsToBeRemoved;
            lock (blockListPolicy)
            {
                blockListItemsToBeRemoved =
                    blockListPolicy.BlockList.FindAll(
                        blockListItem => group.Lesson.BlockedWebsites.Any(lessonItem => blockListItem.ItemName == lessonItem));

                blockListItemsToBeRemoved.ForEach(item => { blockListPolicy.BlockList.Remove(item); });
            }

            return blockListItemsToBeRemoved;
        }

        private void AuditAllowListItemRemoval(clsGroup group, List<clsAllowListItem> allowListItems)
        {
            allowListItems.ForEach(a => _auditLogger.LogDeleteFromAllowList(
                _groups.GroupNameFromGuid(group.GroupGuid), ExpiryAuditUser, a.ItemName));
        }

        private void AuditBlockListItemRemoval(clsGroup group, List<clsBlockListItem> blockListItemsToBeRemoved)
        {
            blockListItemsToBeRemoved.ForEach(a => _auditLogger.LogDeleteFromBlockList(_groups.GroupNameFromGuid(group.GroupGuid), ExpiryAuditUser, a.ItemName));
        }

        /// <summary>
        /// Sends one REMOVEPOLICYITEM message that lists all the items to every client, and sends
        /// nothing for an empty collection. The block-list overload below works the same way.
        /// </summary>
        private void NotifyClientsOfRemovePolicyItems(IReadOnlyCollection<clsAllowListItem> itemsToBeRemoved,
            string policyName)
        {
            if (itemsToBeRemoved.Any())
            {
                _messageHandler.NotifyAllClients(RemovePolicyItemCommand,
                    PolicyItemMessageBuilder.FormatRemovePolicyItemMessage(policyName, itemsToBeRemoved));
            }
        }

        private void NotifyClientsOfRemovePolicyItems(IReadOnlyCollection<clsBlockListItem> itemsToBeRemoved,
            string policyName)
        {
            if (itemsToBeRemoved.Any())
            {
                _messageHandler.NotifyAllClients(RemovePolicyItemCommand,
                    PolicyItemMessageBuilder.FormatRemovePolicyItemMessage(policyName, itemsToBeRemoved));
            }
        }

        /// <summary>
        /// Example: a group named Year 9 maps to '&lt;Year 9 Allow List&gt;'. FindPolicy may return
        /// null, and the caller handles that.
        /// </summary>
        private clsPolicy AllowListPolicyForGroup(string groupGuid)
        {
            var groupName = _groups.GroupNameFromGuid(groupGuid);
            var policyName = "<" + groupName + " Allow List>";

            return _policies.FindPolicy(policyName);
        }

        private clsPolicy BlockListPolicyForGroup(string groupGuid)
        {
            var groupName = _groups.GroupNameFromGuid(groupGuid);
            var policyName = "<" + groupName + " Block List>";

            return _policies.FindPolicy(policyName);
        }

        /// <summary>
        /// ClientsAddedToOtherGroups maps a group GUID to client IDs. Each entry becomes one
        /// REMOVEGROUPMEMBERS command for that group.
        /// </summary>
        private void UndoClientsAddedToOtherGroupsDuringLesson(clsLesson lesson)
        {
            Log.InfoFormat("Removing clients from groups that were added during this lesson");

            lesson.ClientsAddedToOtherGroups.ForEach(kvp =>
            {
                var groupId = kvp.Key;
                var groupMembers = GetGroupMembers(kvp.Value);
                Log.InfoFormat("Removing clients from group with guid: '{0}', clients: '[{1}]'", groupId, string.Join(",", kvp.Value));
                //  Remove those clients from their staged groups during the lesson
                SendGroupCommand("REMOVEGROUPMEMBERS", GetGroupNameFromId(groupId), groupMembers);
            });
        }

        /// <summary>
        /// Each entry of ClientsRemovedFromOtherGroups becomes one ADDGROUPMEMBERS command that
        /// puts the clients back.
        /// </summary>
        private void UndoClientsRemovedFromOtherGroupsDuringLesson(clsLesson lesson)
        {
            Log.InfoFormat("Adding clients to groups from which they were removed during this lesson");

            lesson.ClientsRemovedFromOtherGroups.ForEach(kvp =>
            {
                var groupId = kvp.Key;
                var groupMembers = GetGroupMembers(kvp.Value);
                Log.InfoFormat("Adding clients to group with guid: '{0}', clients: '[{1}]'", groupId, string.Join(",", kvp.Value));
                //  Add them back to the staged groups that they were originally removed from after the lesson expires
                SendGroupCommand("ADDGROUPMEMBERS", GetGroupNameFromId(groupId), groupMembers);
            });
        }

        private string GetGroupNameFromId(string groupId)
        {
            return _groups.GroupNameFromGuid(groupId);
        }

        /// <summary>
        /// Sends the command down the console message path. Header fields are split by \x01, the
        /// header ends at \x02, and the payload is the group name followed by the member XML.
        /// Socket and confirmation IDs are -1, and the user field carries the internal
        /// lesson-expirer tag.
        /// </summary>
        private void SendGroupCommand(string command, string groupName, IEnumerable<clsGroup.clsGroupMember> members)
        {
            var membersXml = MessageSerializer.XmlSerialize(members);
            _messageHandler.ExecuteConsoleMessage(new MessageParams((id => null))
            {
                ClientSocketID = -1,
                ConfirmationID = -1,
                DataForServer = command + '\x01' + -1 + '\x01' + -1 + '\x01' + "internal:lesson expirer - no user"+ '\x02' + groupName + '\x01' + membersXml,
                ReturnData = "",
                TheData = groupName + '\x01' + membersXml,
                ThisCommandArgs = new[] { command, "-1", "-1", "internal:lesson expirer - no user" }
            });
        }

        /// <summary>
        /// Builds one member per client ID, named by computer or user name according to
        /// DefaultBuiltInGroupType, with MemberRemoveAtTime -1 and an empty reason.
        /// </summary>
        private List<clsGroup.clsGroupMember> GetGroupMembers(IEnumerable<int> clientIds)
        {
            return clientIds.Select(id => new clsGroup.clsGroupMember
            {
                MemberName = GetMemberName(id),
                MemberFilterType = GetMemberFilterType(),
                MemberRemoveAtTime = -1,
                MemberWhyAdded = ""
            }).ToList();
        }

        private FilterType GetMemberFilterType()
        {
            return _settings.DefaultBuiltInGroupType == Definitions.GroupType.Computer
                ? FilterType.ComputerName
                : FilterType.Username;
        }

        private string GetMemberName(int clientId)
        {
            var client = _clients.GetClientById(clientId);
            return _settings.DefaultBuiltInGroupType == Definitions.GroupType.Computer ?
                client.ComputerName : client.UserName;
        }

        /// <summary>
        /// Expires each policy that is due and returns the GUID of its group through
        /// IPolicyToGroupFinder. The result is lazy over the materialised list, so group lookup
        /// runs when the caller enumerates it.
        /// </summary>
        private IEnumerable<string> ExpireStandaloneAllowAndBlockListPolicies(DateTime time)
        {
            var policies = GetAllowAndBlockPoliciesExpiredAfterTime(time).ToList();
            policies.ForEach(policy => 
            {
                Log.InfoFormat("Expiring allow and block lists in policy '{0}' due to policy expiry at {1}", 
                    policy.PolicyName, policy.AllowAndBlockListExpiryTime);
                ExpireAllowAndBlockListPolicies(policy);
            });

            return policies
                .Select(_policyToGroupFinder.FindGroup)
                .Select(group => group.GroupGuid);
        }

        /// <summary>
        /// The lists are copied before clearing so clients can be told which items went. Setting
        /// the expiry to DateTime.MaxValue stops the policy from matching again and drops it from
        /// the next-expiry search.
        /// </summary>
        private void ExpireAllowAndBlockListPolicies(clsPolicy policy)
        {
            var oldAllowList = policy.AllowList.ToList();
            var oldBlockList = policy.BlockList.ToList();

            policy.AllowList.Clear();
            policy.BlockList.Clear();
            policy.AllowAndBlockListExpiryTime = DateTime.MaxValue;

            NotifyClientsOfRemovePolicyItems(oldAllowList, policy.PolicyName);
            NotifyClientsOfRemovePolicyItems(oldBlockList, policy.PolicyName);
        }

        private void SendLessonEndEvents(IEnumerable<string> groupIds)
        {
            groupIds.Distinct().ForEach(groupId =>
            {
                _lessonsService.OnLessonEnded(new[] {groupId});
            });
        }

        /// <summary>
        /// Despite the name, this selects policies whose expiry is at or before time, that is,
        /// already due.
        /// </summary>
        private IEnumerable<clsPolicy> GetAllowAndBlockPoliciesExpiredAfterTime(DateTime time) =>
            _policies.Where(p => p.AllowAndBlockListExpiryTime <= time);

        /// <summary>
        /// Returns at once if TestExpiryNow set StopWaiting before this call, and the exchange
        /// resets the flag. Otherwise it sleeps in one-second steps and checks the flag on each
        /// step. Waits round up to whole seconds: 2500 ms sleeps three times (2500, 1500, 500
        /// remaining). A zero or negative wait, from an expiry already past, skips sleeping.
        /// </summary>
        private void SleepUntilNextExpiryCheck()
        {
            var remainingMillis = CalculateHowManyMillisUntilNextCheck();
            while (Interlocked.Exchange(ref _keepWaiting, KeepWaiting) == StopWaiting)
            {
                // Avoid unnessecary processing if we're being kept awake (or we're waiting for a thread to end
                return;
            }

            while (remainingMillis > 0 && _keepWaiting==KeepWaiting)
            {
                Thread.Sleep(MillisecondsInOneSecond);
                remainingMillis -= MillisecondsInOneSecond;
            }
        }

        /// <summary>
        /// Waits until the next expiry when it falls within the next 60.25 s. Otherwise it wakes
        /// 250 ms past the next minute boundary and recomputes; DateTime.MaxValue always takes this
        /// branch.
        /// </summary>
        private double CalculateHowManyMillisUntilNextCheck()
        {
            var now = DateTime.UtcNow;
            var nextExpiry = GetNextExpiryTime();

            return ExpiryDueInNextMinute(nextExpiry, now)
                ? CalculateMillisUntilNextExpiry(nextExpiry, now)
                : CalculateMillisUntilNextMinuteBoundary(now);
        }

        /// <summary>
        /// Minimum over all policy expiry times and lesson expiries, starting from
        /// DateTime.MaxValue, which stays when nothing is pending. Policies are scanned first, and
        /// a lesson replaces only a strictly earlier time. So groupId is non-empty only when a
        /// lesson is the earliest, and that picks the log line.
        /// </summary>
        private DateTime GetNextExpiryTime()
        {
            var nextExpiry = DateTime.MaxValue;
            var policyName = "";
            _policies.ForEach(p =>
            {
                if (p.AllowAndBlockListExpiryTime < nextExpiry)
                {
                    nextExpiry = p.AllowAndBlockListExpiryTime;
                    policyName = p.PolicyName;
                }
            });

            var groupId = "";
            _groups.ForEach(g =>
            {
                if (g.Lesson != null && g.Lesson.LessonExpiry < nextExpiry)
                {
                    nextExpiry = g.Lesson.LessonExpiry;
                    groupId = g.GroupGuid;
                }
            });

            if (nextExpiry != DateTime.MaxValue)
            {
                if (string.IsNullOrEmpty(groupId))
                {
                    Log.InfoFormat("Discovered next expiry time '{0:u}' is for policy '{1}'", nextExpiry, policyName);
                }
                else
                {
                    Log.InfoFormat("Discovered next expiry time '{0:u}' is for lesson in group with guid '{1}'", nextExpiry, groupId);
                }
            }

            return nextExpiry;
        }

        private static bool ExpiryDueInNextMinute(DateTime nextExpiry, DateTime now) =>
            nextExpiry < now.AddMilliseconds(SlightlyLongerThanOneMinuteInMilliseconds);

        private static double CalculateMillisUntilNextExpiry(DateTime nextExpiry, DateTime now) =>
            nextExpiry.Subtract(now).TotalMilliseconds;

        /// <summary>
        /// Example: at 10:15:42.300 this gives 60250 - 300 - 42000 = 17950 ms, waking at
        /// 10:16:00.250.
        /// </summary>
        private static double CalculateMillisUntilNextMinuteBoundary(DateTime now) =>
            SlightlyLongerThanOneMinuteInMilliseconds - now.Millisecond - now.Second * MillisecondsInOneSecond;

        /// <summary>
        /// Ends the worker's current wait within about one second. If called between waits, it
        /// makes the next wait return at once.
        /// </summary>
        public void TestExpiryNow()
        {
            _keepWaiting = StopWaiting;
        }
    }
}
