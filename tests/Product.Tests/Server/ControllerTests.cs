using System;
using System.Linq;
using ApplicationDataDLL;
using ConnectionServiceClient;
using Newtonsoft.Json.Linq;
using Server;
using Server.Controllers;
using Server.Controllers.Stats;
using Server.Models;
using Server.Services;
using Xunit;

namespace Product.Tests.Server
{
    public class ControllerTests : IDisposable
    {
        private readonly ServerFixture _fixture = new ServerFixture();
        private readonly TestMessageHandler _handler = new TestMessageHandler();

        public void Dispose() => _fixture.Dispose();

        private LessonsService Lessons() => new LessonsService(_fixture.Data.Groups, _fixture.Data.TaltetraSettings);

        private ManageController Manage() =>
            new ManageController(_handler, new TimeCalculator(), _fixture.Data.TaltetraSettings, _fixture.Access,
                new SendMessageService(_handler, _fixture.Clients, new RichTextConverter()), new CloudActionLoggerService(_handler),
                _fixture.Data.Groups, null, _fixture.Clients, Lessons());

        [Fact]
        public void ManageLockscreen_ByATeacher_AddsTheClientsUserToTheScreensLockedGroup()
        {
            var reply = _fixture.Call(Manage(), "Post:manage/lockscreen", "teacher", new { clients = new[] { new { id = 1 } }, timeoutMins = 5, reason = "focus" });

            Assert.True((bool)reply["success"], reply.ToString());
            var message = Assert.Single(_handler.Console);
            Assert.Equal(new[] { "ADDGROUPMEMBERS", "-1", "-1", "webapi:teacher" }, message.ThisCommandArgs);
            Assert.StartsWith("ADDGROUPMEMBERS\u0001-1\u0001-1\u0001webapi:teacher\u0002Screens Locked\u0001", message.DataForServer);
            Assert.StartsWith("Screens Locked\u0001", message.TheData);
            Assert.Contains("<MemberName>amy</MemberName>", message.TheData);
        }

        [Fact]
        public void ManageLockscreen_ByAUserWithoutAccess_IsRefusedAndSendsNothing()
        {
            var reply = _fixture.Call(Manage(), "Post:manage/lockscreen", "pupil", new { clients = new[] { new { id = 1 } }, timeoutMins = 5, reason = "focus" });

            Assert.False((bool)reply["success"]);
            Assert.Empty(_handler.Console);
        }

        [Fact]
        public void ManageLockscreen_OfAClientOutsideTheUsersGroups_IsRefused()
        {
            _fixture.Clients.All.Add(new TestClient { ID = 2, UserName = "zed", ComputerName = "PC2" });

            var reply = _fixture.Call(Manage(), "Post:manage/lockscreen", "teacher", new { clients = new[] { new { id = 2 } }, timeoutMins = 5, reason = "x" });

            Assert.False((bool)reply["success"]);
            Assert.Equal("ed-pro.errors.access-rights.no-access-to-clients", (string)reply["translationId"]);
        }

        [Fact]
        public void LessonsStart_SetsTheGroupsLessonOnce_AndTheExpirerEndsIt()
        {
            var lessons = Lessons();
            var ended = new System.Collections.Generic.List<string>();
            lessons.LessonEnded = ids => ended.AddRange(ids);
            var expirer = new LessonExpirer(_fixture.Data.Policies, _handler, lessons, new PolicyToGroupFinder(_fixture.Data.Groups), _fixture.Data.Groups,
                new CloudActionLoggerService(_handler), _fixture.Clients, _fixture.Data.TaltetraSettings);
            var controller = new LessonsController(expirer, _fixture.Data.Groups, _fixture.Access, new CloudActionLoggerService(_handler), lessons);
            var expiry = new DateTime(2030, 1, 1, 10, 0, 0, DateTimeKind.Utc);

            Assert.True((bool)_fixture.Call(controller, "Post:lessons/start", "teacher", new { groupGuid = ServerFixture.GroupGuid, expiryTime = expiry })["success"]);
            Assert.False((bool)_fixture.Call(controller, "Post:lessons/start", "teacher", new { groupGuid = ServerFixture.GroupGuid, expiryTime = expiry })["success"]);
            Assert.Equal(expiry, _fixture.Data.Groups.GroupFromGuid(ServerFixture.GroupGuid).Lesson.LessonExpiry);

            expirer.ExpiryCheck(expiry.AddMinutes(-1));
            Assert.NotNull(_fixture.Data.Groups.GroupFromGuid(ServerFixture.GroupGuid).Lesson);
            expirer.ExpiryCheck(expiry);
            Assert.Null(_fixture.Data.Groups.GroupFromGuid(ServerFixture.GroupGuid).Lesson);
            Assert.Equal(new[] { ServerFixture.GroupGuid }, ended);
        }

        [Fact]
        public void LessonExpirer_EndsTheLessonOfAGroupWithoutAllowOrBlockList()
        {
            var expirer = new LessonExpirer(_fixture.Data.Policies, _handler, Lessons(), new PolicyToGroupFinder(_fixture.Data.Groups), _fixture.Data.Groups,
                new CloudActionLoggerService(_handler), _fixture.Clients, _fixture.Data.TaltetraSettings);
            var group = new clsGroup(_fixture.Data) { GroupNameAndType = new clsGroup.clsGroupNameAndType { GroupGUID = "G2", GroupName = "Class 7B" } };
            _fixture.Data.Groups.Add(group);
            group.Lesson = new clsLesson { LessonExpiry = new DateTime(2030, 1, 1, 10, 0, 0, DateTimeKind.Utc) };

            expirer.ExpiryCheck(group.Lesson.LessonExpiry);

            Assert.Null(_fixture.Data.Groups.GroupFromGuid("G2").Lesson);
        }

        [Fact]
        public void LessonsStart_ForAGroupTheUserCannotAccess_IsRefused()
        {
            var lessons = Lessons();
            var controller = new LessonsController(null, _fixture.Data.Groups, _fixture.Access, new CloudActionLoggerService(_handler), lessons);

            var reply = _fixture.Call(controller, "Post:lessons/start", "pupil", new { groupGuid = ServerFixture.GroupGuid, expiryTime = DateTime.UtcNow.AddHours(1) });

            Assert.False((bool)reply["success"]);
            Assert.Null(_fixture.Data.Groups.GroupFromGuid(ServerFixture.GroupGuid).Lesson);
        }

        [Fact]
        public void LicenseStats_WithoutALicence_ReportNoLicensesButTheConnectedClients()
        {
            var controller = new LicenseStatsController(_fixture.Data, _fixture.Clients, new Licensing());

            var data = _fixture.Call(controller, "Get:stats/active-clients", "teacher")["data"];

            Assert.Equal(0, (int)data["maxLicenses"]);
            Assert.Equal(1, (int)data["connected"]);
        }

        private class Licensing : IClientLicensing
        {
            public int LicensedWorkstationCount() => 0;
        }

        [Fact]
        public void ClientStats_CountTheClientsPerOperatingSystem()
        {
            _fixture.Clients.All.Add(new TestClient { ID = 2, UserName = "bo", OperatingSystem = OperatingSystemType.Chrome });

            var data = _fixture.Call(new ClientStatsController(_fixture.Clients), "Get:stats/clients-os", "teacher")["data"];

            Assert.Equal(1, (int)data["Windows"]);
            Assert.Equal(1, (int)data["Chrome"]);
            Assert.Equal(0, (int)data["macOS"]);
        }

        [Fact]
        public void ServerDetails_NameTheVersionAndEstablishment()
        {
            var reply = _fixture.Call(new ServerDetailsController(_fixture.Data), "Get:details", "teacher");

            Assert.True((bool)reply["success"], reply.ToString());
            Assert.Equal(_fixture.Data.ApplicationVersionForDisplay, (string)reply["data"]["version"]);
        }
    }
}
