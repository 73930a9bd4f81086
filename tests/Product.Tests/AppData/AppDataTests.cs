using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using ActiveDirectory;
using ApplicationDataDLL;
using ApplicationDataDLL.EdPro.Console;
using Definitions;
using Xunit;

namespace Product.Tests.AppData
{
    public class AppDataTests : IDisposable
    {
        private readonly string _folder = Path.Combine(Path.GetTempPath(), "appdata-" + Guid.NewGuid().ToString("N"));

        public void Dispose()
        {
            if (Directory.Exists(_folder))
                Directory.Delete(_folder, true);
        }

        private static clsGroup Group(clsApplicationData data, string guid, string name, params string[] members)
        {
            return new clsGroup(data)
            {
                GroupNameAndType = new clsGroup.clsGroupNameAndType { GroupGUID = guid, GroupName = name, GroupType = GroupType.UserGroup },
                GroupMembers = members.Select(m => new clsGroup.clsGroupMember { MemberName = m, MemberFilterType = FilterType.ftUSER }).ToList(),
                GroupPolicies = DefaultPolicies.Names(name).Select(p => new clsGroupPolicy { PolicyName = p, PolicyStatus = PolicyState.Enabled }).ToList(),
            };
        }

        [Fact]
        public void Settings_FilledByExtractSettingsFromMessage_AreSavedAndLoadedBack()
        {
            var data = new clsApplicationData(_folder);
            ADSettings.ExtractSettingsFromMessage(data.TaltetraSettings,
                new[] { "school.local", "dc01", "admin", "secret", "true", "false", "true" });
            data.TaltetraSettings.AdvancedActiveDirectorySettings.ConnectionString = "LDAP://dc01/ou=pupils,dc=school,dc=local";
            data.SaveSettings();

            var loaded = new clsApplicationData(_folder).TaltetraSettings;

            Assert.Equal("school.local", loaded.ActiveDirectoryDomain);
            Assert.Equal("dc01", loaded.ActiveDirectoryComputer);
            Assert.Equal("admin", loaded.ActiveDirectoryUsername);
            Assert.Equal("secret", loaded.ActiveDirectoryPassword);
            Assert.True(loaded.MobileDevicesSyncWithActiveDirectory);
            Assert.False(loaded.ActiveDirectoryUseFQDN);
            Assert.True(loaded.LogonIOSDevices);
            Assert.Equal("LDAP://dc01/ou=pupils,dc=school,dc=local", loaded.AdvancedActiveDirectorySettings.ConnectionString);
            Assert.False(ADSettings.IsActiveDirectoryDisabled(loaded));
        }

        [Fact]
        public void Groups_WithMembersAndLesson_AreSavedAndLoadedBack_AndCopiesAreIndependent()
        {
            var data = new clsApplicationData(_folder);
            var group = Group(data, "G1", "Class 7A", "amy", "ben");
            group.Lesson = new clsLesson { LessonExpiry = new DateTime(2030, 1, 2, 10, 0, 0) };
            group.Lesson.BlockedWebsites.Add("games.example");
            group.Lesson.ClientsAddedToOtherGroups.Add("G2", new HashSet<int> { 4, 5 });
            data.Groups.Add(group);
            data.Groups.SaveChanges();

            var groups = new clsApplicationData(_folder).Groups;
            var copy = groups.CopyOfGroupList;
            copy.Clear();

            var loaded = groups.GroupFromGuid("G1");
            Assert.Equal("Class 7A", groups.GroupNameFromGuid("G1"));
            Assert.Equal(new[] { "amy", "ben" }, loaded.GroupMembers.Select(m => m.MemberName));
            Assert.Equal(new[] { "<Class 7A Allow List>", "<Class 7A Block List>" }, loaded.GroupPolicies.Select(p => p.PolicyName));
            Assert.Contains("games.example", loaded.Lesson.BlockedWebsites);
            Assert.Equal(new[] { 4, 5 }, loaded.Lesson.ClientsAddedToOtherGroups["G2"].OrderBy(i => i));
            Assert.Equal(data.Groups.GroupsMD5Hash, groups.GroupsMD5Hash);
        }

        [Fact]
        public void RenameGroup_RenamesTheGroupsDefaultPolicies()
        {
            var data = new clsApplicationData(_folder);
            data.Groups.Add(Group(data, "G1", "Old", "amy"));
            data.Policies.Add(new clsPolicy { PolicyName = "<Old Allow List>" });

            data.Groups.RenameGroup("Old", "New");

            Assert.Equal("G1", data.Groups.GroupGuidFromName("New"));
            Assert.Equal("<New Allow List>", data.Groups.GroupFromGuid("G1").GroupPolicies[0].PolicyName);
            Assert.NotNull(data.Policies.FindPolicy("<New Allow List>"));
            Assert.True(data.Policies.ChangesNeedSaving);
        }

        [Fact]
        public void RemoteViewing_IsTakenFromEnabledPoliciesOnly()
        {
            var data = new clsApplicationData(_folder);
            var group = Group(data, "G1", "Lab", "pc1");
            data.Groups.Add(group);
            data.Policies.Add(new clsPolicy
            {
                PolicyName = "<Lab Block List>",
                SettingsList = { new clsSettingListItem { SettingType = GroupSettingType.RemoteViewAndControlAllowed, SettingParamaters = "No_Deny" } }
            });

            Assert.Equal(clsGroup.RemoteViewingAllowed.No_Deny, group.IsRemoteViewingAllowed());
            group.GroupPolicies[1].PolicyStatus = PolicyState.Disabled;
            Assert.Equal(clsGroup.RemoteViewingAllowed.Yes_Allow, group.IsRemoteViewingAllowed());
        }

        [Fact]
        public void ConsoleAccessRights_AddFilterRemoveFirstFound_AndAUsersAccessToGroups()
        {
            var data = new clsApplicationData(_folder);
            data.Groups.Add(Group(data, "G1", "Class 7A"));
            data.Groups.Add(Group(data, "G2", "Class 8B"));
            var rights = data.TaltetraSettings.ConsoleAccessRights;
            IClsConsoleAccessRights serverRights = rights;

            var teacher = new clsAccessRight2 { EntityName = "teacher" };
            teacher.GroupsConsoleCanAccess.Add(new clsGroupsAccess("Class 7A", AccessType.Granted));
            serverRights.AddAccessRight(teacher);
            serverRights.AddAccessRight(new clsAccessRight2 { EntityName = "cloud1", IsCloudUser = true, CloudId = "c1" });
            serverRights.AddAccessRight(new clsAccessRight2 { EntityName = "cloud2", IsCloudUser = true, CloudId = "c2" });

            Assert.Equal(new[] { "cloud1", "cloud2" }, serverRights.Filter(r => r.IsCloudUser).Select(r => r.Item.EntityName));
            Assert.True(serverRights.RemoveFirstFound(r => r.IsCloudUser));
            Assert.Equal(new[] { "teacher", "cloud2" }, rights.CopyOfConsoleAccessRightsList.Select(r => r.EntityName));
            Assert.False(serverRights.RemoveFirstFound(r => r.EntityName == "nobody"));

            Assert.Equal(new[] { "Class 7A" }, rights.GetAccessibleGroupsForEntity("TEACHER").Select(g => g.GroupName));
            Assert.Empty(rights.GetAccessibleGroupsForEntity("stranger"));
            Assert.Equal(new[] { "Class 7A" }, teacher.FilterOutGroupsThatAreNotVisable(data.Groups.CopyOfGroupList).Select(g => g.Name));
            Assert.Empty(teacher.FilterOutGroupsThatAreNotManageable(data.Groups.CopyOfGroupList));
            Assert.False(teacher.AllowedToManageGroupPolicies("Class 7A"));

            var admin = new clsAccessRight2(ref data, true) { FullAccess = true };
            Assert.Equal(new[] { "Class 7A", "Class 8B" }, admin.GetListOfAccessibleGroups().Select(g => g.GroupName));
        }

        [Fact]
        public void RemoveGroupAccess_TakesTheGroupAndItsDefaultPoliciesAway()
        {
            var right = new clsAccessRight2();
            right.GroupsConsoleCanAccess.Add(new clsGroupsAccess("A", AccessType.Granted));
            right.PoliciesConsoleCanAccess.AddRange(new[] { "<A Allow List>", "<A Block List>", "Other" }
                .Select(p => new clsPolicyAccess { PolicyName = p, AccessType = AccessType.Granted }));

            var clone = right.Clone();
            right.RemoveGroupAccess("A");

            Assert.Empty(right.GroupsConsoleCanAccess);
            Assert.Equal(new[] { "Other" }, right.PoliciesConsoleCanAccess.Select(p => p.PolicyName));
            Assert.Equal(3, clone.PoliciesConsoleCanAccess.Count);
            Assert.Equal("A", clone.PoliciesConsoleCanAccess[0].GetPolicyGroupName());
        }

        [Fact]
        public void FeatureAccess_BasicConsoleOnlyWatchesClients()
        {
            var basic = new clsAccessRight2 { BasicConsole = true };

            var refused = FeatureAccess.IsAllowedToAccessFeatureCloudTranslatable(basic, FeatureName.LockScreens, s => s, GroupType.BuiltInUserGroup);
            var allowed = FeatureAccess.IsAllowedToAccessFeatureCloudTranslatable(basic, FeatureName.ClientActivityControl_ShowThumbnails, s => s, GroupType.BuiltInUserGroup);

            Assert.False(string.IsNullOrEmpty(refused.Reason));
            Assert.Equal("", allowed.Reason);
        }

        [Fact]
        public void Licence_OfTheProgramAsShipped_IsUnlicensed()
        {
            var data = new clsApplicationData();
            var licence = data.Licence;

            Assert.True(File.Exists(Path.Combine(data.DataFolder, clsGroups.GroupsFileName)));
            Assert.Empty(data.Groups.CopyOfGroupList);
            Assert.Empty(data.ManagedPolicies.Policies);
            Assert.False(licence.ValidLicence);
            Assert.False(licence.IsLicencedForMsm());
            Assert.Equal(0, licence.MaxWorkstations);
            Assert.Equal("", licence.ActivationCode);
        }

        [Fact]
        public void Licence_ThatHasExpired_IsUnlicensed()
        {
            Directory.CreateDirectory(_folder);
            File.WriteAllText(Path.Combine(_folder, clsLicence2.LicenceFileName),
                "<Licence><EstablishmentName>School</EstablishmentName><ActivationCode>A1</ActivationCode>" +
                "<MaxWorkstations>30</MaxWorkstations><ExpirationDate>2001-01-01T00:00:00</ExpirationDate></Licence>");

            var licence = new clsApplicationData(_folder).Licence;

            Assert.Equal("School", licence.EstablishmentName);
            Assert.False(licence.ValidLicence);
            Assert.Equal(0, licence.MaxWorkstations);
        }

        [Fact]
        public void Log_ReadFromItsTextForm_KeepsFieldsAndSavesTheScreenshot()
        {
            var log = new clsLog { LogType = LogType.ViolationLog, ComputerName = "PC1", ViolationReason = "a=b", ViolationSeverityLevel = 2, ViolationAlertConsoles = true };
            var raw = log.GetLogAsStringNonSerialised() + "\u0001ViolationScreenShot=" + Convert.ToBase64String(new byte[] { 1, 2, 3 });

            var read = new clsLog(raw, _folder, true, "01/02/2030", new ScreenshotFilenameGenerator());

            Assert.Equal(LogType.ViolationLog, read.LogType);
            Assert.Equal("PC1", read.ComputerName);
            Assert.Equal("a=b", read.ViolationReason);
            Assert.Equal(2, read.ViolationSeverityLevel);
            Assert.True(read.ViolationAlertConsoles);
            Assert.Equal("01/02/2030", read.OfflineLogDate);
            Assert.Equal(new byte[] { 1, 2, 3 }, File.ReadAllBytes(Path.Combine(_folder, read.ViolationScreenShotlocation)));
            Assert.Equal((int)LogTypes.iUnknown, (int)new clsLog("garbage", _folder, false, "", null).LogType);
        }
    }
}
