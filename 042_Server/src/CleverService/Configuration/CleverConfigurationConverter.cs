/*
 * Maps a stored Clever configuration onto the SisConfiguration model. District, school ids,
 * username preference, admins and import schedule are copied across. The default access rights are
 * reshaped into SIS access right settings, and each AnswerType becomes a boolean.
 */
using System.Collections.Generic;
using System.Linq;
using ApplicationDataDLL;
using ServerApp.Clever;
using ServerApp.Clever.InternalModels;
using ServerApp.Clever.Settings;

namespace Server.CleverService.Configuration
{
    public static class CleverConfigurationConverter
    {
        public static SisConfiguration ConvertCleverConfigurationToSisConfiguration(CleverConfiguration cleverConfig)
        {
            // SchoolIds is copied with ToList, so a null value would throw. A null AdminUsers
            // instead becomes an empty list.
            return new SisConfiguration
            {
                DistrictId = cleverConfig.DistrictId,
                SchoolIds = cleverConfig.SchoolIds.ToList(),
                UsernameMappingPreference = cleverConfig.UsernameMappingPreference,
                AccessRights = ConvertAccessRights(cleverConfig),
                AdminUsers = cleverConfig.AdminUsers == null ? new List<string>() : cleverConfig.AdminUsers.ToList(),
                IsImportScheduleEnabled = cleverConfig.ScheduledImportEnabled,
                ScheduledImportTime = cleverConfig.ScheduledImportTime,
            };
        }

        /// <summary>
        /// Each fine-grained flag is true only when the stored answer is exactly Allow; every other
        /// AnswerType value gives false. For example, DeleteGroup = Deny gives CanDeleteGroup =
        /// false. Both DefaultExtendedGroupAccessRights and DefaultAccessRights are dereferenced,
        /// so neither may be null.
        /// </summary>
        private static SisAccessRightsSettings ConvertAccessRights(CleverConfiguration cleverConfig) =>
            new SisAccessRightsSettings
            {
                FineGrainedSettings = new FineGrainedAccessRightsSettings
                {
                    CanDeleteGroup = cleverConfig.DefaultExtendedGroupAccessRights.DeleteGroup == AnswerType.Allow,
                    ManageClassroomLayout =
                        cleverConfig.DefaultExtendedGroupAccessRights.ManageClassRoomLayout == AnswerType.Allow,
                    ManageGroupAccessRights =
                        cleverConfig.DefaultExtendedGroupAccessRights.ManageGroupAccessRights == AnswerType.Allow,
                    ManageGroupMembers =
                        cleverConfig.DefaultExtendedGroupAccessRights.ManageGroupMembers == AnswerType.Allow,
                    ManageGroupName = cleverConfig.DefaultExtendedGroupAccessRights.ManageGroupName == AnswerType.Allow,
                    ManageGroupPolicies =
                        cleverConfig.DefaultExtendedGroupAccessRights.ManageGroupPolicies == AnswerType.Allow,
                    ManageGroupSettings =
                        cleverConfig.DefaultExtendedGroupAccessRights.ManageGroupSettings == AnswerType.Allow
                },
                BasicConsoleOnly = cleverConfig.DefaultAccessRights.BasicConsole,
            };
    }
}
