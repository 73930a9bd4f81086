using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using ApplicationDataDLL;
using Definitions;
using Newtonsoft.Json.Linq;
using Server;
using Server.CleverService;
using Server.Controllers;
using Server.Controllers.Stats;
using Server.ModelConverters;
using Server.Services;
using Server.Services.GroupServices;
using Xunit;

namespace Product.Tests.Server
{
    public class GroupTests : IDisposable
    {
        private readonly ServerFixture _fixture = new ServerFixture();

        public void Dispose() => _fixture.Dispose();

        [Fact]
        public void GroupData_ListsTheUsersGroupsWithTheirConnectedMembers()
        {
            var controller = new GroupDataController(_fixture.Data.Groups, _fixture.Data.TaltetraSettings, _fixture.Clients, _fixture.Access);

            var groups = (JArray)_fixture.Call(controller, "Get:AvailableGroupsWithMemberCount", "teacher", new { initialGuid = "", count = 10 })["data"];
            var none = (JArray)_fixture.Call(controller, "Get:AvailableGroupsWithMemberCount", "pupil", new { initialGuid = "", count = 10 })["data"];

            var group = Assert.Single(groups);
            Assert.Equal(ServerFixture.GroupGuid, (string)group["id"]);
            Assert.Equal("Class 7A", (string)group["name"]);
            Assert.Equal(1, (int)group["memberCount"]);
            Assert.Empty(none);
            Assert.Equal(1, (int)_fixture.Call(new GroupStatsController(_fixture.Data.Groups), "Get:stats/group-count", "teacher")["data"]);
        }

        private GroupManagementController Management(List<clsGroup> added)
        {
            var injector = new GroupsInjector((groups, data, who) => added.AddRange(groups), rights => { }, (names, who) => { }, (g, m, who) => { }, (g, m, who) => { }, "webapi");
            var files = new Dictionary<string, string>();
            var persister = new CleverConfigurationPersister((name, data, mode) => mode == ReadOrWrite.Read ? "" : files[name] = data, "cleverconfiguration.dat",
                new SisImportService(Path.Combine(_fixture.Folder, "sis.json")));
            var access = new GroupAccessService(injector, new ConsoleUserSearch(_fixture.Rights, _fixture.Data.TaltetraSettings), persister, () => _fixture.Rights.CopyOfConsoleAccessRightsList);
            var creation = new GroupCreationService(_fixture.Data.Groups, new ClsGroupsBuilder(_fixture.Data), injector, access, new GroupNamingService(_fixture.Data.Groups));
            return new GroupManagementController(_fixture.Access, creation, null, null, null);
        }

        private static object Request(string origin, string id) => new
        {
            request = new
            {
                groups = new[] { new { id, name = "Maths 9", origin, type = "UserGroup", usersWithAccess = new[] { "teacher" }, members = new[] { new { identifier = "amy", filterType = "ftUSER" } } } }
            }
        };

        [Fact]
        public void GroupsCreate_AddsAGoogleClassroomGroupWithItsMembersAndDefaultPolicies()
        {
            var added = new List<clsGroup>();

            var reply = _fixture.Call(Management(added), "Post:groups/create", "teacher", Request("Google", "gc-1"));

            Assert.True((bool)reply["success"], reply.ToString());
            var group = Assert.Single(added);
            Assert.Equal("gc-1", group.GroupNameAndType.GroupGUID);
            Assert.Equal("Maths 9", group.Name);
            Assert.Equal(new[] { "amy" }, group.GroupMembers.Select(m => m.MemberName));
            Assert.Equal(DefaultPolicies.Names("Maths 9"), group.GroupPolicies.Select(p => p.PolicyName));
        }

        [Fact]
        public void GroupsCreate_RefusesGroupsNotFromGoogleAndExistingIds()
        {
            var added = new List<clsGroup>();

            Assert.False((bool)_fixture.Call(Management(added), "Post:groups/create", "teacher", Request("Local", "gc-2"))["success"]);
            _fixture.Call(Management(added), "Post:groups/create", "teacher", Request("Google", ServerFixture.GroupGuid));

            Assert.Empty(added);
        }

        [Fact]
        public void ApplyPolicies_RefusesNoGroupsAndEntireNetworkWithOthers()
        {
            var controller = new GroupPoliciesController(_fixture.Data.Groups, _fixture.Data.Policies, _fixture.Access, null);

            var none = _fixture.Call(controller, "Post:ApplyPolicies", "teacher", new { groupGuids = new string[0], policies = new object[0] });
            var mixed = _fixture.Call(controller, "Post:ApplyPolicies", "teacher", new { groupGuids = new[] { "ENTIRENETWORK", ServerFixture.GroupGuid }, policies = new object[0] });
            var unknown = _fixture.Call(controller, "Post:ApplyPolicies", "teacher", new { groupGuids = new[] { "nope" }, policies = new object[0] });

            Assert.Equal("No groups selected to apply profile to", (string)none["description"]);
            Assert.StartsWith("Cannot apply profile.", (string)mixed["description"]);
            Assert.Equal("Could not find groups: ", (string)unknown["description"]);
        }
    }
}
