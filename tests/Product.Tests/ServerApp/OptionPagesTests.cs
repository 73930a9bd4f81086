using System;
using System.Collections.Generic;
using System.Data.SQLite;
using System.DirectoryServices;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using ActiveDirectory;
using ApplicationDataDLL;
using DevComponents.DotNetBar;
using DevComponents.DotNetBar.Controls;
using GarneRo.Core;
using Newtonsoft.Json;
using ServerApp;
using ServerApp.Misc;
using ServerApp.Reporting;
using TaltetraCommon;
using Xunit;
using Message = ServerApp.Message;

namespace Product.Tests.ServerApp
{
    public class OptionPagesTests : IDisposable
    {
        readonly ServerAppAdapter _adapter = new ServerAppAdapter();
        readonly string _dir = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "serverapp-" + Guid.NewGuid().ToString("N"))).FullName;

        public void Dispose() => Directory.Delete(_dir, true);

        // ---- Active Directory ----

        static readonly string[] AuthNames = { "Anonymous", "Delegation", "Encryption / Secure Sockets Layer", "Fast Bind", "Readonly Server", "Sealing", "Secure", "Server Bind", "Signing" };

        ActiveDirectoryController AdController(CheckBoxX useAdvanced, TextBoxX connection, List<AuthFlagWithName> boxes, TextBoxX domain)
        {
            var controller = new ActiveDirectoryController(_adapter, useAdvanced, new GroupBox(), new LabelX(), connection, new LabelX(), boxes, new ButtonX(),
                new CheckBoxX(), new CheckBoxX(), domain, new LabelX(), () => _adapter.TaltetraSettings);
            controller.Initialise();
            return controller;
        }

        [Fact]
        public void ActiveDirectory_SaveWithAdvancedOff_ClearsTheConnectionString()
        {
            _adapter.TaltetraSettings.AdvancedActiveDirectorySettings.ConnectionString = "LDAP://old";
            var useAdvanced = new CheckBoxX();
            var connection = new TextBoxX();
            var controller = AdController(useAdvanced, connection, AuthNames.Select(n => new AuthFlagWithName(n, new CheckBoxX())).ToList(), new TextBoxX());
            Assert.True(useAdvanced.Checked);
            Assert.Equal("LDAP://old", connection.Text);

            useAdvanced.Checked = false;
            controller.SaveSettings();

            Assert.Equal("", _adapter.TaltetraSettings.AdvancedActiveDirectorySettings.ConnectionString);
            Assert.Equal("", JsonConvert.DeserializeObject<AdvancedActiveDirectorySettings>(_adapter.Sent.Single().Split(Message.CmdTag)[1]).ConnectionString);
        }

        [Fact]
        public void ActiveDirectory_TurningAdvancedOn_ImportsTheLegacyDomainThroughActiveDirectory()
        {
            _adapter.TaltetraSettings.ActiveDirectoryComputer = "127.0.0.1:1";
            _adapter.TaltetraSettings.ActiveDirectoryDomain = "school.example";
            var useAdvanced = new CheckBoxX();
            var connection = new TextBoxX();
            var boxes = AuthNames.Select(n => new AuthFlagWithName(n, new CheckBoxX())).ToList();
            var controller = AdController(useAdvanced, connection, boxes, new TextBoxX { Text = "school.example" });

            useAdvanced.Checked = true;

            Assert.Equal(ADSettings.DirectoryEntryFromServerAndDomain("127.0.0.1:1", "school.example", "", "").Path, connection.Text);
            Assert.Equal(AuthenticationTypes.Secure, controller.GetCurrentSettings().AuthenticationType);
            Assert.False(ADSettings.TestADSettings(_adapter.TaltetraSettings, controller.GetCurrentSettings()));
        }

        // ---- Cloud ----

        [Fact]
        public void Cloud_InvalidDomain_CannotBeApplied()
        {
            var domain = new TextBoxX();
            var status = new LabelX();
            var apply = new ButtonX();
            new CloudConfigController(_adapter, domain, status, apply);

            domain.Text = "school";

            Assert.False(apply.Enabled);
            Assert.StartsWith("Invalid domain", status.Text);
        }

        // ---- Misc options ----

        [Fact]
        public void MiscOptions_BindingFollowsTheSwitchUntilAppliedOrCleared()
        {
            var options = new MiscOptions(false);
            var controller = new MiscOptionsController();
            var blocking = new SwitchButton { BindingContext = new BindingContext() };
            blocking.CreateControl();
            controller.Initialize(options);
            controller.AddBinding(blocking, "Value", "UseHardwareLevelDeviceBlocking");

            blocking.Value = true;
            Assert.False(options.UseHardwareLevelDeviceBlocking);
            controller.ApplyChanges();
            Assert.True(options.UseHardwareLevelDeviceBlocking);

            blocking.Value = false;
            controller.ClearChanges();
            controller.ApplyChanges();
            Assert.True(options.UseHardwareLevelDeviceBlocking);
        }

        // ---- Caches ----

        // The server's application data, and its answers to the console's cache messages.
        ServerAppAdapter ServerWithGroups(clsApplicationData server)
        {
            _adapter.Handlers["GET_GROUPS_HASH"] = p => server.Groups.GroupsMD5Hash;
            _adapter.Handlers["GetGroupListAsString"] = p => string.Join("\x01", server.Groups.CopyOfGroupList.Select(g => g.Name));
            _adapter.Handlers["GETGROUPSLIST"] = p => clsXMLSerialise.Serialise(server.Groups.CopyOfGroupList, null);
            _adapter.Handlers["GET_POLICY_HASH"] = p => server.Policies.PoliciesMD5Hash;
            _adapter.Handlers["GetPolicyList"] = p => "Lesson\u0001Exam";
            return _adapter;
        }

        [Fact]
        public void AppDataCache_UpdatesGroupsAndPoliciesOnlyWhenTheHashChanges()
        {
            var server = new clsApplicationData(Path.Combine(_dir, "server"));
            server.Groups.Add(new clsGroup { Name = "Year 7", GroupGuid = "g7" });
            ServerWithGroups(server);
            var console = new clsApplicationData(Path.Combine(_dir, "console"));
            var cache = new AppDataCache(console, m => _adapter.SendMessageToServer(m));

            cache.GroupsCache.UpdateCache().Wait();
            cache.PolicyCache.UpdateCache().Wait();
            Assert.Equal(new[] { "Year 7" }, console.GroupsList);
            Assert.Equal("g7", console.Groups.CopyOfGroupList.Single().GroupGuid);
            Assert.Equal(new[] { "Lesson", "Exam" }, console.PolicyList);

            _adapter.Sent.Clear();
            cache.GroupsCache.UpdateCache().Wait();
            cache.PolicyCache.UpdateCache().Wait();
            Assert.Equal(new[] { "GET_GROUPS_HASH", "GET_POLICY_HASH" }, _adapter.SentCommands);

            server.Groups.Add(new clsGroup { Name = "Year 8", GroupGuid = "g8" });
            cache.GroupsCache.UpdateCache().Wait();
            Assert.Equal(new[] { "Year 7", "Year 8" }, console.Groups.CopyOfGroupList.Select(g => g.Name));
        }

        [Fact]
        public void GroupsCache_NoGroupsFromTheServer_KeepsTheGroupsAndAsksAgain()
        {
            var console = new clsApplicationData(Path.Combine(_dir, "console"));
            console.Groups.Add(new clsGroup { Name = "Kept", GroupGuid = "k" });
            _adapter.Handlers["GET_GROUPS_HASH"] = p => "H1";
            _adapter.Handlers["GETGROUPSLIST"] = p => "";
            var cache = new GroupsCache(m => _adapter.SendMessageToServer(m), console);

            cache.UpdateCache().Wait();
            cache.UpdateCache().Wait();

            Assert.Equal("Kept", console.Groups.CopyOfGroupList.Single().Name);
            Assert.Equal(2, _adapter.SentCommands.Count(c => c == "GETGROUPSLIST"));
        }

        // ---- Insight users (encrypted files) ----

        [Fact]
        public void UserDataSource_WritesEncryptedAndReadsBack()
        {
            var file = Path.Combine(_dir, "Data", "InsightUsers.dat");
            new UserDataSource(modLockFile.ReadOrWriteEncryptedTextFile, file).SaveUsers(new[] { new UserData("amy.teacher", 1, true) });

            Assert.DoesNotContain("amy.teacher", File.ReadAllText(file));
            var read = new UserDataSource(modLockFile.ReadOrWriteEncryptedTextFile, file).RetrieveUsers().Single();
            Assert.Equal(("amy.teacher", 1, true), (read.Username, read.Role, read.IsEnabled));
        }

        [Fact]
        public void UserToGroupDataSource_ImportsKnownUsersAndGroupsOnly()
        {
            var users = new UserDataSource(modLockFile.ReadOrWriteEncryptedTextFile, Path.Combine(_dir, "users.dat"));
            users.SaveUsers(new[] { new UserData("amy", 0, true), new UserData("bob", 0, true), new UserData("cal", 0, true) });
            var importFile = Path.Combine(_dir, "import.csv");
            var mappingFile = Path.Combine(_dir, "groups.dat");
            var source = new UserToGroupDataSource(users, () => new[] { new global::Data.Models.Group { Id = 1 }, new global::Data.Models.Group { Id = 2 } },
                modLockFile.ReadOrWriteEncryptedTextFile, mappingFile, importFile);
            source.SaveGroups(new[] { new UserToGroup(0, "amy", 1), new UserToGroup(1, "bob", 2), new UserToGroup(2, "cal", 2) });
            File.WriteAllLines(importFile, new[] { "amy,2,99", "bob", "zed,1" });

            source.ImportNewGroupMappings();

            var read = new UserToGroupDataSource(null, null, modLockFile.ReadOrWriteEncryptedTextFile, mappingFile, null).RetrieveUserToGroups();
            Assert.Equal(new[] { "amy:2", "cal:2" }, read.Select(m => m.Username + ":" + m.GroupId).OrderBy(m => m));
            Assert.StartsWith("Add new Insight user to group here.", File.ReadAllText(importFile));
        }
    }
}
