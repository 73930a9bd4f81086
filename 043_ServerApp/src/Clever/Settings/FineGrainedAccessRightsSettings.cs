namespace ServerApp.Clever.Settings
{
    public class FineGrainedAccessRightsSettings
    {
        public bool ManageGroupMembers;
        public bool ManageGroupPolicies;
        public bool ManageClassroomLayout;
        public bool ManageGroupAccessRights;
        public bool ManageGroupSettings;
        public bool ManageGroupName;
        public bool CanDeleteGroup;

        public FineGrainedAccessRightsSettings()
        {
            ManageGroupMembers = true;
            ManageGroupPolicies = true;
            ManageClassroomLayout = true;
            ManageGroupAccessRights = true;
            ManageGroupSettings = true;
            ManageGroupName = true;
            CanDeleteGroup = true;
        }
    }
}
