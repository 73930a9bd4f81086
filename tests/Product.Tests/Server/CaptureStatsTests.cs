using System;
using System.Collections.Generic;
using System.Linq;
using ApplicationDataDLL;
using Data;
using Data.Core.Services;
using Data.Dapper;
using Definitions;
using Newtonsoft.Json.Linq;
using Product.Tests.Data;
using Server.Controllers;
using Server.Services;
using Xunit;

namespace Product.Tests.Server
{
    public class CaptureStatsTests : IDisposable
    {
        private readonly ServerFixture _fixture = new ServerFixture();
        private readonly ShardFolder _shards = new ShardFolder();

        public void Dispose()
        {
            _shards.Dispose();
            _fixture.Dispose();
        }

        [Fact]
        public void UsersWithCaptures_AreTheUsersCapturedInTheGroupsTheConsoleUserCanSee()
        {
            // The shard's Groups table holds ENTIRENETWORK (id 1); captures of user1 and user3 are logged to it, user2's to group 7.
            _fixture.Data.Groups.Add(new clsGroup(_fixture.Data) { GroupNameAndType = new clsGroup.clsGroupNameAndType { GroupGUID = "ENTIRENETWORK", GroupName = "Entire Network", GroupType = GroupType.UserGroup } });
            var db = new Database(new Session(_shards.Create("s.sqlite")), 1, DateTime.Now);
            var controller = new UserController(new UserAggregatorService(_fixture.Access, new DatabaseAggregator(new List<IDatabase> { db }), new GroupService(db)));

            var users = ((JArray)_fixture.Call(controller, "Get:users-with-captures", "teacher")["data"]).Select(u => (string)u).OrderBy(u => u);
            var none = (JArray)_fixture.Call(controller, "Get:users-with-captures", "pupil")["data"];

            Assert.Equal(new[] { "user1", "user3" }, users);
            Assert.Empty(none);
        }

        private class Details : IServerDetailsService
        {
            public string LicenseKey() => "LIC-1";
        }

        private class Clock : GarneRo.Core.ITimeProvider
        {
            public DateTime UtcNow => DateTime.UtcNow;
            public DateTime Now => DateTime.Now;
        }

        private global::Server.Controllers.Stats.CaptureStatsController CaptureStatsOverTheEntireNetwork()
        {
            _fixture.Data.Groups.Add(new clsGroup(_fixture.Data) { GroupNameAndType = new clsGroup.clsGroupNameAndType { GroupGUID = "ENTIRENETWORK", GroupName = "Entire Network", GroupType = GroupType.UserGroup } });
            var db = new Database(new Session(_shards.Create("s.sqlite")), 1, DateTime.Now);
            var service = new CaptureAggregatorService(new DatabaseAggregator(new List<IDatabase> { db }), _fixture.Access, new GroupService(db), new Clock(), new Details());
            return new global::Server.Controllers.Stats.CaptureStatsController(service);
        }

        [Fact]
        public void CaptureCountsByUser_CoverTheEntireNetworkForAUserWhoSeesIt()
        {
            var controller = CaptureStatsOverTheEntireNetwork();

            var counts = (JObject)_fixture.Call(controller, "Post:stats/captures-grouping-count", "teacher", new { grouping = "User", filters = new { } })["data"];
            var none = (JObject)_fixture.Call(controller, "Post:stats/captures-grouping-count", "pupil", new { grouping = "User", filters = new { } })["data"];

            Assert.Equal(new[] { "user1", "user2", "user3" }, counts.Properties().Select(p => p.Name).OrderBy(n => n));
            Assert.All(counts.Properties(), p => Assert.Equal(1, (int)p.Value));
            Assert.Empty(none.Properties());
        }

        [Fact]
        public void CaptureCounts_FilteredToUsersOfAnotherServerOnly_AreEmpty()
        {
            var controller = CaptureStatsOverTheEntireNetwork();
            var filters = new { users = new[] { new { name = "user1", origin = new { server = "LIC-2" } } } };

            var counts = (JObject)_fixture.Call(controller, "Post:stats/captures-grouping-count", "teacher", new { grouping = "User", filters })["data"];
            var byMonth = (JObject)_fixture.Call(controller, "Post:stats/captures-grouping-count-with-granularity", "teacher", new { grouping = "User", filters, granularity = "Month" })["data"];

            Assert.Empty(counts.Properties());
            Assert.Empty(byMonth.Properties());
        }
    }
}
