/*
 * Converts access right settings both ways between the SIS settings model, which uses booleans,
 * and the application's rights types, which use AnswerType. Bool maps Allow to true and everything
 * else to false. Answer maps true to Allow and false to Deny. So bool to Answer to Bool
 * round-trips unchanged, while any AnswerType other than Allow or Deny comes back as Deny.
 */
using ApplicationDataDLL;
using ServerApp.Clever.Settings;

namespace Server.CleverService
{
    public static class SisAccessRightsExtensions
    {
        public static clsGroupsAccess.clsExtendedGroupAccessRights ToExtendedGroupAccessRights(
            this FineGrainedAccessRightsSettings settings) => new clsGroupsAccess.clsExtendedGroupAccessRights
                {
                    ManageClassRoomLayout = settings.ManageClassroomLayout.Answer(),
                    ManageGroupAccessRights = settings.ManageGroupAccessRights.Answer(),
                    ManageGroupName = settings.ManageGroupName.Answer(),
                    ManageGroupMembers = settings.ManageGroupMembers.Answer(),
                    ManageGroupSettings = settings.ManageGroupSettings.Answer(),
                    ManageGroupPolicies = settings.ManageGroupPolicies.Answer(),
                    DeleteGroup = settings.CanDeleteGroup.Answer(),
                };
        
        /// <summary>
        /// Only BasicConsole is set here. All other clsAccessRight2 members keep the values its
        /// constructor gives them.
        /// </summary>
        public static clsAccessRight2 ToAccessRights(
            this SisAccessRightsSettings settings) => new clsAccessRight2
            {
                BasicConsole = settings.BasicConsoleOnly,
            };

        /// <summary>
        /// Builds one settings object from a rights object's BasicConsole flag and a separate set
        /// of extended group rights. It reverses ToAccessRights together with
        /// ToExtendedGroupAccessRights.
        /// </summary>
        public static SisAccessRightsSettings AccessRights(this clsAccessRight2 accessRights,
            clsGroupsAccess.clsExtendedGroupAccessRights extendedGroupAccessRights) => new SisAccessRightsSettings
            {
                BasicConsoleOnly = accessRights.BasicConsole,
                FineGrainedSettings = new FineGrainedAccessRightsSettings
                {
                    ManageGroupSettings = extendedGroupAccessRights.ManageGroupSettings.Bool(),
                    ManageGroupMembers = extendedGroupAccessRights.ManageGroupMembers.Bool(),
                    ManageGroupName = extendedGroupAccessRights.ManageGroupName.Bool(),
                    ManageGroupPolicies = extendedGroupAccessRights.ManageGroupPolicies.Bool(),
                    ManageGroupAccessRights = extendedGroupAccessRights.ManageGroupAccessRights.Bool(),
                    ManageClassroomLayout = extendedGroupAccessRights.ManageClassRoomLayout.Bool(),
                    CanDeleteGroup = extendedGroupAccessRights.DeleteGroup.Bool(),
                }
            };

        public static bool Bool(this AnswerType answerType) => answerType == AnswerType.Allow;

        /// <summary>
        /// false becomes Deny, never any other AnswerType value.
        /// </summary>
        public static AnswerType Answer(this bool answerType) => answerType ? AnswerType.Allow : AnswerType.Deny;
    }
}
