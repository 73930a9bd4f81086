using System;
using System.Collections.Generic;
using System.Linq;
using ServerApp.Clever.Settings;

namespace ServerApp.Clever
{
    public class SisConfiguration
    {
        public bool IsImportScheduleEnabled { get; set; }
        public DateTime ScheduledImportTime { get; set; }
        public string DistrictId { get; set; }
        public List<string> SchoolIds { get; set; }
        public List<string> AdminUsers { get; set; }
        public SisAccessRightsSettings AccessRights { get; set; }
        public SisImportSourceOption ImportSource { get; set; }
        public Controllers.CleverUsernamePreference UsernameMappingPreference { get; set; }
        public string StudentsCsvPath { get; set; }
        public string TeachersCsvPath { get; set; }

        public SisConfiguration()
        {
            AccessRights = new SisAccessRightsSettings();
            AdminUsers = new List<string>();
            SchoolIds = new List<string>();
        }

        public SisConfiguration Copy()
        {
            var copy = new SisConfiguration
            {
                AccessRights = new SisAccessRightsSettings
                {
                    FineGrainedSettings = new FineGrainedAccessRightsSettings
                    {
                        ManageGroupSettings = AccessRights.FineGrainedSettings.ManageGroupSettings,
                        ManageGroupPolicies = AccessRights.FineGrainedSettings.ManageGroupPolicies,
                        ManageClassroomLayout = AccessRights.FineGrainedSettings.ManageClassroomLayout,
                        ManageGroupAccessRights = AccessRights.FineGrainedSettings.ManageGroupAccessRights,
                        ManageGroupName = AccessRights.FineGrainedSettings.ManageGroupName,
                        ManageGroupMembers = AccessRights.FineGrainedSettings.ManageGroupMembers,
                        CanDeleteGroup = AccessRights.FineGrainedSettings.CanDeleteGroup
                    },
                    BasicConsoleOnly = AccessRights.BasicConsoleOnly
                },
                IsImportScheduleEnabled = IsImportScheduleEnabled,
                ScheduledImportTime = ScheduledImportTime,
                DistrictId = DistrictId,
                SchoolIds = new List<string>(),
                AdminUsers = new List<string>(),
                ImportSource = ImportSource, 
                UsernameMappingPreference = UsernameMappingPreference,
                StudentsCsvPath = StudentsCsvPath,
                TeachersCsvPath = TeachersCsvPath
            };
            copy.SchoolIds.AddRange(SchoolIds);
            copy.AdminUsers.AddRange(AdminUsers);
            return copy;
        }


        public override bool Equals(object obj)
        {
            var model = obj as SisConfiguration;
            return model != null &&
                   model.IsImportScheduleEnabled == IsImportScheduleEnabled &&
                   model.ScheduledImportTime == ScheduledImportTime &&
                   AreListsEqual(model.SchoolIds, SchoolIds) &&
                   model.DistrictId == DistrictId &&
                   model.ImportSource == ImportSource &&
                   model.StudentsCsvPath == StudentsCsvPath &&
                   model.TeachersCsvPath == TeachersCsvPath &&
                   model.UsernameMappingPreference == UsernameMappingPreference &&
                   AreListsEqual(model.AdminUsers, AdminUsers) &&
                   model.AccessRights.BasicConsoleOnly == AccessRights.BasicConsoleOnly &&
                   AreAccessRightsEqual(model.AccessRights);
        }

        private bool AreListsEqual(List<string> first, List<string> second)
        {
            if (first.Count != second.Count)
                return false;

            if (first.Any(item => !second.Contains(item)))
                return false;

            return second.All(item => first.Contains(item));
        }

        private bool AreAccessRightsEqual(SisAccessRightsSettings accessRights)
        {
            return accessRights.BasicConsoleOnly == AccessRights.BasicConsoleOnly &&
                   accessRights.FineGrainedSettings.ManageGroupSettings == AccessRights.FineGrainedSettings.ManageGroupSettings &&
                   accessRights.FineGrainedSettings.ManageClassroomLayout == AccessRights.FineGrainedSettings.ManageClassroomLayout &&
                   accessRights.FineGrainedSettings.ManageGroupAccessRights == AccessRights.FineGrainedSettings.ManageGroupAccessRights &&
                   accessRights.FineGrainedSettings.ManageGroupMembers == AccessRights.FineGrainedSettings.ManageGroupMembers &&
                   accessRights.FineGrainedSettings.ManageGroupPolicies == AccessRights.FineGrainedSettings.ManageGroupPolicies &&
                   accessRights.FineGrainedSettings.ManageGroupName == AccessRights.FineGrainedSettings.ManageGroupName &&
                   accessRights.FineGrainedSettings.CanDeleteGroup == AccessRights.FineGrainedSettings.CanDeleteGroup;
        }
    }
}
