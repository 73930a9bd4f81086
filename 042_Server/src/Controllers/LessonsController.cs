/*
 * Manages a group's lesson, held as a clsLesson on the group whose LessonExpiry marks when it
 * ends. Every endpoint that names a group first finds it in the shared group collection. It then
 * checks that the user can access the group and may use both the allow list and the block list,
 * and the first failing check supplies the response. Start creates a lesson, set-expiry and end
 * move its expiry, and end works by setting the expiry to DateTime.MinValue. After any change the
 * collection is saved and the lesson expirer is asked to test expiries right away.
 */
using System;
using ApplicationDataDLL;
using ConnectionServiceClient;
using log4net;
using Server.Services;
using System.Linq;
using System.Reflection;

namespace Server.Controllers
{
    public class LessonsController
    {
        private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);
        /// <summary>
        /// These prefixes tell the endpoints apart in warnings, because set-expiry, end and
        /// get-expiry share the same helper methods.
        /// </summary>
        private const string EndLessonLogPrefix = "End lesson";
        private const string SetLessonExpiryLogPrefix = "Set lesson expiry";
        private const string GetLessonExpiryLogPrefix = "Get lesson expiry";
        private const string StartLessonLogPrefix = "Start lesson";

        private readonly ILessonExpirer _lessonExpirer;
        private readonly clsGroups _groups;
        private readonly IAccessRightsService _accessRights;
        private readonly ICloudActionLoggerService _auditLogger;
        private readonly ILessonsService _lessonsService;

        public LessonsController(
            ILessonExpirer lessonExpirer,
            clsGroups groups,
            IAccessRightsService accessRights, ICloudActionLoggerService auditLogger, ILessonsService lessonsService)
        {
            _lessonExpirer = lessonExpirer;
            _groups = groups;
            _accessRights = accessRights;
            _auditLogger = auditLogger;
            this._lessonsService = lessonsService;
        }

        [ConnectionServicePost("lessons/start")]
        public ApiResponse StartLesson(RequestContext context, string groupGuid, DateTime expiryTime)
        {
            Log.InfoFormat("{0}: set lesson expiry for group with guid: {1} to expiry of {2:u}", StartLessonLogPrefix, groupGuid, expiryTime);
            var groupCheck = CheckGroupValidity(groupGuid, StartLessonLogPrefix);
            var group = groupCheck.Item1;
            // A missing group stops the request before access is checked; unknown and forbidden
            // groups both end with the same "does not exist" failure.
            if (group == null) return groupCheck.Item2;

            var accessRightCheck = CheckAccessRights(context, groupGuid, StartLessonLogPrefix);
            if (!accessRightCheck.Item1) return accessRightCheck.Item2;

            // The audit entry is written before the existing-lesson check, so an attempt that is
            // then refused is still audit logged.
            AuditLogSetLessonExpiryTime(context.User, groupGuid, expiryTime);
            // Only a group with no lesson object can start one; otherwise the caller must use
            // set-expiry or end.
            if (group.Lesson != null)
            {
                return ApiResponse.Failure("Group has an existing lesson", "ed-pro.errors.allowed-websites.group-has-existing-lesson");
            }
            group.Lesson = new clsLesson{LessonExpiry = expiryTime};
            // The change is made in memory on the group first, then the dirty flag is set and the
            // collection saved, and only then is the expirer asked to test expiry.
            _groups.ChangesNeedSaving = true;
            _groups.SaveChanges();
            _lessonExpirer.TestExpiryNow();
            var lessonStartNotificationGroups = new[] { groupGuid };
            // Listeners are notified with an array holding just this group's guid, after the
            // lesson has been saved.
            _lessonsService.OnLessonStarted(lessonStartNotificationGroups);
            return ApiResponse.Successful(null, "Success", "response.success");
        }

        [ConnectionServicePost("lessons/set-expiry")]
        public ApiResponse SetExpiry(RequestContext context, string groupGuid, DateTime expiryTime)
        {
            return SetLessonExpiry(context, groupGuid, expiryTime, SetLessonExpiryLogPrefix);
        }

        [ConnectionServiceGet("lessons/get-expiry")]
        public ApiResponse GetExpiry(RequestContext context, string groupGuid)
        {
            return GetLessonExpiry(context, groupGuid, GetLessonExpiryLogPrefix);
        }

        [ConnectionServiceGet("lessons/get-default-lesson-length")]
        public ApiResponse GetDefaultLessonLength()
        {
            // TotalMinutes is cast to int, which truncates: a length of 45.75 minutes is reported
            // as 45.
            var defaultLessonLengthMinutes = (int)_lessonsService.GetDefaultLessonLength().TotalMinutes;
            Log.InfoFormat("Get default lesson length: default lesson length in minutes is {0}", defaultLessonLengthMinutes);
            return ApiResponse.Successful(new { defaultLessonLength = defaultLessonLengthMinutes }, "Success", "response.success");
        }

        [ConnectionServicePost("lessons/end")]
        public ApiResponse EndLesson(RequestContext context, string groupGuid)
        {
            // Ending a lesson keeps the lesson object but sets its expiry to DateTime.MinValue,
            // earlier than any real time. Like set-expiry, it fails when the group has no lesson.
            return SetLessonExpiry(context, groupGuid, DateTime.MinValue, EndLessonLogPrefix);
        }

        private ApiResponse SetLessonExpiry(RequestContext context, string groupGuid, DateTime expiryTime, string logPrefix)
        {
            Log.InfoFormat("{0}: set lesson expiry for group with guid: {1} to expiry of {2:u}", logPrefix, groupGuid, expiryTime);
            // A suffix is appended to the caller's prefix, so end-lesson warnings carry "End
            // lesson: set lesson expiry" as their label.
            var groupCheck = CheckGroupValidity(groupGuid, logPrefix + ": set lesson expiry");
            var group = groupCheck.Item1;
            if (group == null) return groupCheck.Item2;

            var accessRightCheck = CheckAccessRights(context, groupGuid, logPrefix + ": set lesson expiry");
            if (!accessRightCheck.Item1) return accessRightCheck.Item2;

            AuditLogSetLessonExpiryTime(context.User, groupGuid, expiryTime);
            if (group.Lesson == null)
            {
                return ApiResponse.Failure("Group has no existing lesson", "ed-pro.errors.allowed-websites.group-has-no-existing-lesson");
            }
            // Any expiry is accepted here, including one in the past or the DateTime.MinValue sent
            // by EndLesson.
            group.Lesson.LessonExpiry = expiryTime;
            _groups.ChangesNeedSaving = true;
            _groups.SaveChanges();
            _lessonExpirer.TestExpiryNow();
            return ApiResponse.Successful(null, "Success", "response.success");
        }

        private ApiResponse GetLessonExpiry(RequestContext context, string groupGuid, string logPrefix)
        {
            var groupCheck = CheckGroupValidity(groupGuid, logPrefix + ": get lesson expiry");
            var group = groupCheck.Item1;
            if (group == null) return groupCheck.Item2;

            var accessRightCheck = CheckAccessRights(context, groupGuid, logPrefix + ": get lesson expiry");
            if (!accessRightCheck.Item1) return accessRightCheck.Item2;
            // With no lesson the answer is DateTime.MaxValue rather than a failure, so a caller
            // sees "no lesson" as an expiry that never arrives.
            var expiryTime = DateTime.MaxValue;
            if (group.Lesson != null)
            {
                expiryTime = group.Lesson.LessonExpiry;
            }
            Log.InfoFormat("{0}: get lesson expiry for group with guid: {1}, expiry: {2:u}", logPrefix, groupGuid, expiryTime);
            return ApiResponse.Successful(expiryTime, "Success", "response.success");
        }

        /// <summary>
        /// Returns (group, null) when the group is found and (null, error) otherwise, so callers
        /// test Item1 for null and return Item2.
        /// </summary>
        private Tuple<clsGroup, ApiResponse> CheckGroupValidity(string groupGuid, string logPrefix)
        {
            var group = FindGroup(groupGuid);
            if (group == null)
            {
                Log.WarnFormat("{0} failed as as no group found with id '{1}'", logPrefix, groupGuid);
                return new Tuple<clsGroup, ApiResponse>(null, GroupDoesNotExistError());
            }

            return new Tuple<clsGroup, ApiResponse>(group, null);
        }

        /// <summary>
        /// Checks group access, then allow-list rights, then block-list rights, and returns on the
        /// first failure. A user without group access gets the same "Group does not exist" error as
        /// for an unknown guid.
        /// </summary>
        private Tuple<bool, ApiResponse> CheckAccessRights(RequestContext context, string groupGuid, string logPrefix)
        {
            if (UserCannotAccessGroup(context.User, groupGuid))
            {
                Log.WarnFormat("{0} failed as user {1} cannot access group with guid: {2}", logPrefix, context.User, groupGuid);
                return new Tuple<bool, ApiResponse>(false, GroupDoesNotExistError());
            }

            if (UserIsNotAllowedAccessToAllowList(context.User))
            {
                Log.WarnFormat("{0} failed as user {1} cannot access the allow list for group with guid: {2}", logPrefix, context.User, groupGuid);
                return new Tuple<bool, ApiResponse>(false, InsufficientAllowListAccessRightsError());
            }

            if (UserIsNotAllowedAccessToBlockList(context.User))
            {
                Log.WarnFormat("{0} failed as user {1} cannot access the block list for group with guid: {2}", logPrefix, context.User, groupGuid);
                return new Tuple<bool, ApiResponse>(false, InsufficientBlockListAccessRightsError());
            }

            return new Tuple<bool, ApiResponse>(true, null);
        }

        private clsGroup FindGroup(string groupGuid)
        {
            // The guid comparison is exact and case-sensitive; if several groups share a guid, the
            // first in enumeration order is used.
            return _groups.Where(g => g.GroupGuid == groupGuid).FirstOrDefault();
        }

        private static ApiResponse GroupDoesNotExistError()
        {
            return ApiResponse.Failure("Group does not exist", "ed-pro.errors.allowed-websites.group-does-not-exist");
        }

        private static ApiResponse InsufficientAllowListAccessRightsError()
        {
            return ApiResponse.Failure("Insufficient access rights", "ed-pro.errors.allowed-websites.insufficient-access-rights");
        }

        private static ApiResponse InsufficientBlockListAccessRightsError()
        {
            return ApiResponse.Failure("Insufficient access rights", "ed-pro.errors.blocked-websites.insufficient-access-rights");
        }

        private bool UserCannotAccessGroup(string user, string groupGuid)
        {
            return !_accessRights.CanAccessGroup(user, groupGuid);
        }

        private bool UserIsNotAllowedAccessToAllowList(string user)
        {
            // Both list rights are required by every lesson endpoint that names a group, including
            // the read-only get-expiry.
            return !_accessRights.IsAccessRightAllowed(user, r => r.CanUseAllowList);
        }

        private bool UserIsNotAllowedAccessToBlockList(string user)
        {
            return !_accessRights.IsAccessRightAllowed(user, r => r.CanUseBlockList);
        }

        private void AuditLogSetLessonExpiryTime(string user, string groupId, DateTime expiryTime)
        {
            // The audit log records the group's name, looked up from its guid, rather than the
            // guid itself.
            string groupName = _groups.GroupNameFromGuid(groupId);
            _auditLogger.LogSetLessonExpiryTime(groupName, user, expiryTime);
        }
    }
}
