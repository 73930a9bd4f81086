using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using ApplicationDataDLL;
using CyviVik;
using Data;
using Data.Dapper;
using Data.PseudoModels;
using DataBrokerClient.DataProvider;
using Definitions;
using MsmProfiles;
using Newtonsoft.Json.Linq;
using Product.Tests.Data;
using Server;
using Server.Controllers;
using Server.Controllers.Stats;
using Server.DataExtraction;
using Server.Reporting;
using Server.Reporting.ResultsProviders;
using Server.Services;
using Server.Services.Stats.DeviceHistory;
using Xunit;

namespace Product.Tests.Server
{
    // The controllers the server core joins beside the first 22: built from 042's classes as TaltetraServer.StartNow builds them.
    public class JoinedControllerTests : IDisposable
    {
        private readonly ServerFixture _fixture = new ServerFixture();
        private readonly TestMessageHandler _handler = new TestMessageHandler();

        public void Dispose() => _fixture.Dispose();

        private BlockedWebsitesController BlockedWebsites() =>
            new BlockedWebsitesController(_fixture.Data.Groups, _fixture.Data.Policies, _fixture.Access, new CloudActionLoggerService(_handler), _handler,
                new ServerFixture.NoExpiry(), new LessonsService(_fixture.Data.Groups, _fixture.Data.TaltetraSettings));

        [Fact]
        public void BlockedWebsites_AddedItemIsBlockedListedAndSentToTheClients_ButNotByAUserWithoutTheBlockListRight()
        {
            var refused = _fixture.Call(BlockedWebsites(), "Post:manage/add-blocked-website", "pupil", new { groupGuid = ServerFixture.GroupGuid, blockedWebsite = new { item = "games.example" } });
            _fixture.Call(BlockedWebsites(), "Post:manage/add-blocked-website", "teacher", new { groupGuid = ServerFixture.GroupGuid, blockedWebsite = new { item = "games.example" } });
            var twice = _fixture.Call(BlockedWebsites(), "Post:manage/add-blocked-website", "teacher", new { groupGuid = ServerFixture.GroupGuid, blockedWebsite = new { item = "GAMES.example" } });

            var listed = Assert.Single((JArray)_fixture.Call(BlockedWebsites(), "Get:manage/blocked-websites", "teacher", new { groupGuid = ServerFixture.GroupGuid })["data"]);
            Assert.Equal("games.example", (string)listed["item"]);
            Assert.Equal("teacher", (string)listed["creator"]);
            Assert.Equal(AnswerType.Yes, _fixture.Data.Policies.FindPolicy("<Class 7A Block List>").BlockList.Single().BlockedURL);
            Assert.StartsWith("ADDPOLICYITEM|<Class 7A Block List>\u0002", Assert.Single(_handler.Notified));
            Assert.False((bool)refused["success"]);
            Assert.False((bool)twice["success"]);
        }

        [Fact]
        public void BlockedWebsitesExpiryTime_IsSetOnTheGroupsBlockListPolicy()
        {
            var expiry = new DateTime(2030, 1, 2, 3, 4, 0);
            _fixture.Call(BlockedWebsites(), "Post:manage/set-blocked-websites-expiry-time", "teacher", new { groupGuid = ServerFixture.GroupGuid, expiryTime = expiry });

            Assert.Equal(expiry, (DateTime)_fixture.Call(BlockedWebsites(), "Get:manage/blocked-websites-expiry-time", "teacher", new { groupGuid = ServerFixture.GroupGuid })["data"]);
            Assert.Equal(expiry, _fixture.Data.Policies.FindPolicy("<Class 7A Block List>").AllowAndBlockListExpiryTime);
        }

        [Fact]
        public void GroupLock_SendsTheLockScreenActionOfTheGroupsActionList_OnlyForAUserWithTheFeature()
        {
            var controller = new GroupActionController(_fixture.Access, _fixture.Data.TaltetraSettings, new ActionPolicyItemService(_handler, _fixture.Access, _fixture.Data.Groups, _fixture.Data.Policies));

            var locked = _fixture.Call(controller, "Post:group/lock", "teacher", new { groupId = ServerFixture.GroupGuid });
            var refused = _fixture.Call(controller, "Post:group/lock", "pupil", new { groupId = ServerFixture.GroupGuid });

            Assert.True((bool)locked["success"]);
            Assert.False((bool)refused["success"]);
            var sent = Assert.Single(_handler.Console);
            Assert.Equal("ADDPOLICYITEM", sent.ThisCommandArgs[0]);
            Assert.StartsWith("<Class 7A Action List>\u0002", sent.TheData);
            Assert.Contains("<ActionType>LockScreen</ActionType>", sent.TheData);
        }

        private class Endpoint : IDataExtractionApiService
        {
            public bool Enabled = true;
            public readonly List<Tuple<string, List<JObject>>> Sent = new List<Tuple<string, List<JObject>>>();
            public Task<SettingsResponse> GetSettings() => Task.FromResult(new SettingsResponse { Enabled = Enabled, Schedule = "0 2 * * *" });
            public Task<T> GetSourceStatus<T>(string source) => Task.FromResult(default(T));
            public Task<List<string>> GetDataSourcesToExport() => Task.FromResult(new List<string> { "captures", "delete_logs" });
            public Task SendData(string source, IEnumerable<JObject> sourceData, CancellationToken cancellationToken, IDataProvider dataProvider)
            {
                lock (Sent) Sent.Add(Tuple.Create(source, sourceData.ToList()));
                return Task.CompletedTask;
            }
        }

        private static DataExtractionService Extraction(Endpoint endpoint) =>
            new DataExtractionService(endpoint, new ReportingDataProvider(new ResultsProviderFactory(new Dictionary<string, IResultsProvider>
            {
                ["captures"] = new DataExtractionCaptureDataProvider(() => new[] { new Capture { CommonId = 7, Host = "PC1", User = "amy", Term = "game", Time = new DateTime(2026, 3, 2, 8, 0, 0) } }),
                ["delete_logs"] = new DataExtractionDeleteLogsDataProvider(null)
            }), null));

        [Fact]
        public void DataExtractionStartNow_SendsEachSourceTheEndpointAsksFor_AsRowsOfItsColumns()
        {
            var endpoint = new Endpoint();

            var reply = _fixture.Call(new DataExtractionController(Extraction(endpoint)), "Get:data-extraction/start-now", "teacher");

            Assert.True((bool)reply["success"]);
            var until = DateTime.UtcNow.AddSeconds(10);
            while (endpoint.Sent.Count < 2 && DateTime.UtcNow < until) Thread.Sleep(20);
            Assert.Equal(new[] { "captures", "delete_logs" }, endpoint.Sent.Select(s => s.Item1));
            var row = Assert.Single(endpoint.Sent[0].Item2);
            Assert.Equal(7, (int)row["id"]);
            Assert.Equal("PC1", (string)row["host"]);
            Assert.Equal("game", (string)row["term"]);
            Assert.Empty(endpoint.Sent[1].Item2);
        }

        [Fact]
        public void DataExtraction_WhenTheEndpointHasItDisabled_SendsNothing()
        {
            var endpoint = new Endpoint { Enabled = false };

            Extraction(endpoint).Start().Wait();

            Assert.Empty(endpoint.Sent);
        }

        [Fact]
        public void ServerSettings_AreReadByTheSchemesPaths_AndAProfileIsAppliedThroughTheServersConsoleCommand()
        {
            _fixture.Data.TaltetraSettings.EmailsServerSettings.MailFrom = "office@school.example";
            var retriever = new TaltetraSettingsRetriever(() => _fixture.Data.TaltetraSettings);
            var dispatch = new ServerMessageHandler(new Clients());
            string applied = null;
            dispatch.RegisterClientMessageHandler("SETTINGS_MAILSERVERSETTINGS", ClientAuthLevel.Console, p => { applied = p.TheData; p.ReturnData = "saved"; });
            var applicator = new ProfileApplicator(new ISettingsHandler[] { new NamedPipeHandler(dispatch.ExecuteConsoleCommand, retriever) }, new SettingsProtector(s => { }, () => new string[0]));
            var controller = new ServerSettingsController(retriever, (profile, scheme) =>
            {
                var result = applicator.ApplyProfile(profile, scheme);
                return result.Success ? ConnectionServiceClient.ApiResponse.Successful(null, result.Description) : ConnectionServiceClient.ApiResponse.Failure(result.Description);
            });
            var scheme = new
            {
                SchemeVersion = 1,
                SettingsGroupHandlers = new Dictionary<string, object>
                {
                    ["Mail Server"] = new
                    {
                        Handler = "NamedPipeCommandHandler",
                        Metadata = new
                        {
                            NamedPipeCommand = "SETTINGS_MAILSERVERSETTINGS", NamedPipeArgumentCount = 2,
                            NamedPipeArgumentMapping = new[]
                            {
                                new { ProfileSettingName = "Sender", TaltetraSettingsPropertyChain = "EmailsServerSettings.MailFrom", NamedPipeArgumentPosition = 0 },
                                new { ProfileSettingName = "SMTP Port", TaltetraSettingsPropertyChain = "EmailsServerSettings.Port", NamedPipeArgumentPosition = 1 }
                            }
                        }
                    }
                }
            };

            var read = _fixture.Call(controller, "Post:RetrieveSettings", "", new { scheme = new { Groups = new[] { new { Name = "Mail", Items = new[] { new { Name = "Sender", PropertyPath = "EmailsServerSettings.MailFrom" }, new { Name = "Other", PropertyPath = "NoSuch.Setting" } } } } } });
            var reply = _fixture.Call(controller, "Post:settings/applyprofile", "teacher",
                new { profile = new { name = "p", settings = new[] { new { name = "Mail Server", settings = new[] { new { name = "SMTP Port", value = 587 } } } } }, scheme });
            var unknown = _fixture.Call(controller, "Post:settings/applyprofile", "teacher",
                new { profile = new { name = "p", settings = new[] { new { name = "Printers", settings = new object[0] } } }, scheme });

            var item = Assert.Single(read["data"]["Settings"].Single()["items"]);
            Assert.Equal("office@school.example", (string)item["value"]);
            Assert.True((bool)reply["success"]);
            Assert.Equal("office@school.example\u0001587", applied);
            Assert.False((bool)unknown["success"]);
        }

        private string WriteComputerLog(string folder, string computer, DateTime day, string user, int fromHour, int toHour)
        {
            var dayFolder = Path.Combine(folder, day.ToString("yyyy-MM-dd"));
            Directory.CreateDirectory(dayFolder);
            Func<int, int, string> line = (type, hour) => string.Join("\u0001", type, computer, day.ToString("yyyy-MM-dd"), hour + ":00:00", user, "0", "s1");
            File.WriteAllLines(Path.Combine(dayFolder, computer + ".txt"), new[] { line(0, fromHour), line(1, toHour) });
            return folder;
        }

        private DeviceHistoryProvider History(string folder) =>
            new DeviceHistoryProvider(new DeviceHistoryStore(folder, _fixture.Clients, File.Exists, File.ReadAllLines), new DeviceHistorySanatizer(TimeZoneInfo.Utc), TimeZoneInfo.Utc);

        [Fact]
        public void DeviceUserHistory_ListsTheLogonsOfTheDevicesComputerLog_WithinAtMostThirtyDays()
        {
            var folder = WriteComputerLog(Path.Combine(_fixture.Folder, "ComputerLoggingV2"), "PC1", new DateTime(2026, 3, 2), "amy", 8, 9);
            var controller = new DeviceHistoryController(_fixture.Access, History(folder));

            var history = _fixture.Call(controller, "Get:device/user-history", "teacher", new { deviceId = 1, startDate = new DateTime(2026, 3, 1), endDate = new DateTime(2026, 3, 3) });
            var tooLong = _fixture.Call(controller, "Get:device/user-history", "teacher", new { deviceId = 1, startDate = new DateTime(2026, 1, 1), endDate = new DateTime(2026, 3, 3) });

            var logon = Assert.Single(history["data"]["userLogonTimes"]);
            Assert.Equal("amy", (string)logon["username"]);
            Assert.Equal(new DateTime(2026, 3, 2, 8, 0, 0), (DateTime)logon["start"]);
            Assert.Equal(new DateTime(2026, 3, 2, 9, 0, 0), (DateTime)logon["end"]);
            Assert.False((bool)tooLong["success"]);
        }

        [Fact]
        public void DeviceUserHistory_OverLessThanADayAcrossMidnight_ReadsTheLastDaysLogToo()
        {
            var folder = WriteComputerLog(Path.Combine(_fixture.Folder, "ComputerLoggingV2"), "PC1", new DateTime(2026, 3, 2), "amy", 8, 9);
            var controller = new DeviceHistoryController(_fixture.Access, History(folder));

            var history = _fixture.Call(controller, "Get:device/user-history", "teacher", new { deviceId = 1, startDate = new DateTime(2026, 3, 1, 12, 0, 0), endDate = new DateTime(2026, 3, 2, 10, 0, 0) });

            Assert.Equal("amy", (string)Assert.Single(history["data"]["userLogonTimes"])["username"]);
        }

        [Fact]
        public void UnusedDevices_AreTheSeenDevicesWithoutALogonInTheirComputerLogs()
        {
            var now = DateTime.UtcNow;
            _fixture.Amy.Status = StatusType.Online;
            _fixture.Clients.All.Add(new TestClient { ID = 2, ComputerName = "PC2", UserName = "No User Logged On", Status = StatusType.Online });
            _fixture.Clients.All.Add(new TestClient { ID = 3, ComputerName = "PC3", UserName = "No User Logged On", Status = StatusType.Online });
            _fixture.Clients.Members = g => _fixture.Clients.All;
            var folder = WriteComputerLog(Path.Combine(_fixture.Folder, "ComputerLoggingV2"), "PC3", now.Date.AddDays(-2), "bob", 10, 11);
            var time = new GarneRo.Core.TimeProvider();
            var history = History(folder);
            var controller = new DeviceStatsController(new global::Server.Services.Stats.DeviceStorageService(), _fixture.Access, null, time, _fixture.Clients,
                new ClientsWithLogonTrailProvider(_fixture.Access, new CachingDeviceLastInUseProvider(new DeviceLastInUseProvider(history, time), time)));

            var count = _fixture.Call(controller, "Get:stats/unused-devices-count", "teacher", new { days = 7 });

            Assert.Equal(1, (int)count["data"]["Count"]);
        }

        [Fact]
        public void CaptureCountsByUserAndMonth_CoverTheCapturesOfEachUser()
        {
            using (var shards = new ShardFolder())
            {
                _fixture.Data.Groups.Add(new clsGroup(_fixture.Data) { GroupNameAndType = new clsGroup.clsGroupNameAndType { GroupGUID = "ENTIRENETWORK", GroupName = "Entire Network", GroupType = GroupType.UserGroup } });
                var db = new Database(new Session(shards.Create("s.sqlite")), 1, DateTime.Now);
                var databases = new DatabaseAggregator(new List<IDatabase> { db });
                var controller = new CaptureStatsController(new CaptureAggregatorService(databases, _fixture.Access, new global::Data.Core.Services.GroupService(db),
                    new GarneRo.Core.TimeProvider(), new ServerDetailsService("LIC-1")));

                var counts = (JObject)_fixture.Call(controller, "Post:stats/captures-grouping-count-with-granularity", "teacher",
                    new { grouping = "User", filters = new { }, granularity = "Month" })["data"];

                Assert.Equal(new[] { "user1", "user2", "user3" }, counts.Properties().Select(p => p.Name).OrderBy(n => n));
                Assert.Equal(1, (int)counts["user1"][ShardFolder.Cut.AddDays(-10).ToString("MMM-yyyy")]);
                Assert.Equal(1, (int)counts["user3"][ShardFolder.Cut.AddDays(3).ToString("MMM-yyyy")]);
            }
        }
    }
}
