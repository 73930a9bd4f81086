using System;
using System.Collections.Generic;
using System.Linq;
using System.Security.Claims;
using ApplicationDataDLL;
using ConnectionServiceClient;
using ConnectionServiceClient.Services;
using GarneRo.Core;
using Newtonsoft.Json.Linq;
using Server;
using Server.Controllers;
using Server.Services;
using Xunit;

namespace Product.Tests.Server
{
    public class ControllerTests2 : IDisposable
    {
        private readonly ServerFixture _fixture = new ServerFixture();
        private readonly TestMessageHandler _handler = new TestMessageHandler();

        public void Dispose() => _fixture.Dispose();

        private AllowedWebsitesController AllowedWebsites() =>
            new AllowedWebsitesController(_fixture.Data.Groups, _fixture.Data.Policies, _fixture.Access, new CloudActionLoggerService(_handler), _handler,
                new ServerFixture.NoExpiry(), new LessonsService(_fixture.Data.Groups, _fixture.Data.TaltetraSettings));

        [Fact]
        public void AllowedWebsites_AddedItemIsListedAndSentToTheClients_Once()
        {
            var reply = _fixture.Call(AllowedWebsites(), "Post:manage/add-allowed-website", "teacher",
                new { groupGuid = ServerFixture.GroupGuid, allowedWebsite = new { item = "example.org" } });

            Assert.True((bool)reply["success"], reply.ToString());
            var listed = Assert.Single((JArray)_fixture.Call(AllowedWebsites(), "Get:manage/allowed-websites", "teacher", new { groupGuid = ServerFixture.GroupGuid })["data"]);
            Assert.Equal("example.org", (string)listed["item"]);
            Assert.Equal("teacher", (string)listed["creator"]);
            Assert.Contains(_handler.Notified, n => n.StartsWith("ADDPOLICYITEM|") && n.Contains("example.org"));

            var again = _fixture.Call(AllowedWebsites(), "Post:manage/add-allowed-website", "teacher",
                new { groupGuid = ServerFixture.GroupGuid, allowedWebsite = new { item = "EXAMPLE.org" } });
            Assert.False((bool)again["success"]);
            Assert.Equal("ed-pro.errors.allowed-websites.already-exists", (string)again["translationId"]);
        }

        [Fact]
        public void AllowedWebsites_WithoutTheAllowListRight_AreRefused()
        {
            var reply = _fixture.Call(AllowedWebsites(), "Post:manage/add-allowed-website", "pupil",
                new { groupGuid = ServerFixture.GroupGuid, allowedWebsite = new { item = "example.org" } });

            Assert.False((bool)reply["success"]);
            Assert.Empty(_fixture.Data.Policies.FindPolicy("<Class 7A Allow List>").AllowList);
        }

        private class Clock : ITimeProvider
        {
            public DateTime UtcNow => DateTime.UtcNow;
            public DateTime Now => DateTime.Now;
        }

        [Fact]
        public void UserAccessAuthorize_GivesAKnownConsoleUserAToken_AndRefusesAStranger()
        {
            var tokens = new UserAccessTokenService(() => "LIC-1", () => "a security key of thirty-two bytes!", (data, key) => data, (data, key) => data,
                new Clock(), (user, permission) => true, new ConsoleUserSearch(_fixture.Rights, _fixture.Data.TaltetraSettings));
            var gateKeeper = new ConsoleGateKeeper(() => _fixture.Rights.EveryonHasFullAccess, email => _fixture.Rights.GetAccessRightForEntity(email) != null);
            var controller = new UserAccessController(tokens, gateKeeper);

            var reply = _fixture.Call(controller, "Post:user/authorize", "", new { identity = new { email = "teacher" } });
            var refused = _fixture.Call(controller, "Post:user/authorize", "", new { identity = new { email = "stranger" } });

            Assert.True((bool)reply["success"], reply.ToString());
            var token = (string)reply["data"]["token"];
            Assert.True((long)reply["data"]["expiry"] > 0);
            Assert.True(tokens.Validate(token, new FeaturePermission[0]).Success);
            Assert.False((bool)refused["success"]);
            Assert.Equal("ed-pro.errors.user-access.unauthorized", (string)refused["translationId"]);
        }

        [Fact]
        public void SensitiveUsers_AreStoredWithTheirCloudDomainStripped_AndOnlyAChangeIsSaved()
        {
            _fixture.Data.TaltetraSettings.CloudConfiguration.ConsoleAccessRightsDomain = "@school.example";
            var saves = 0;
            var controller = new SensitiveUsersController(_fixture.Data.TaltetraSettings, () => saves++);

            _fixture.Call(controller, "Post:settings/sensitive-users", "", new { sensitiveUsers = new[] { "head@school.example", "nurse" } });
            _fixture.Call(controller, "Post:settings/sensitive-users", "", new { sensitiveUsers = new[] { "head@school.example", "nurse" } });

            Assert.Equal(new[] { "head@school.example", "nurse", "head" }, _fixture.Data.TaltetraSettings.SensitiveUsers);
            Assert.Equal(1, saves);
        }

        [Fact]
        public void DeviceInfo_MergesTheStatsOfTheAccessibleDevicesOnly()
        {
            _fixture.Clients.All.Add(new TestClient { ID = 2, UserName = "zed", ComputerName = "PC2" });
            var storage = new global::Server.Services.Stats.DeviceStorageService();
            storage.ReportDeviceStats(_fixture.Amy, new GarneRo.Core.Stats.DriveStats { Capacity = 200, FreeSpace = 50 });
            storage.ReportDeviceStats(_fixture.Clients.GetClientById(2), new GarneRo.Core.Stats.DriveStats { Capacity = 100, FreeSpace = 10 });
            var controller = new DeviceController(_fixture.Access, new global::Server.Services.Stats.DeviceStatsAggregator(new[] { storage }));

            var stats = (JArray)_fixture.Call(controller, "Get:device/info", "teacher", new { deviceIds = new[] { 1, 2 }, columns = new[] { "FreeSpace", "FreeSpacePercentageRemaining" } })["data"]["deviceStats"];

            var device = Assert.Single(stats);
            Assert.Equal(1, (int)device["id"]);
            Assert.Equal(50, (long)device["freeSpace"]);
            Assert.Equal(25.0, (double)device["freeSpacePercentageRemaining"]);
        }
    }
}
