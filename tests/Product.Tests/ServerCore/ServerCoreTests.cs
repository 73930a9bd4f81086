using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Reflection;
using System.Text;
using System.Threading;
using ApplicationDataDLL;
using ConnectionService;
using CyviVik;
using Definitions;
using EduPro.Client;
using Newtonsoft.Json.Linq;
using Product.Tests.CloudClients;
using Product.Tests.Connection;
using Server;
using TaltetraClientSVC;
using Web;
using Xunit;

namespace Product.Tests.ServerCore
{
    [CollectionDefinition("ServerCore", DisableParallelization = true)]
    public class ServerCoreCollection
    {
    }

    // The server as AlroRia --i-am-debugging starts it: the web endpoint on localhost:61060, then the server core.
    // The server, its exam store and the port are one per process: these tests run alone.
    [Collection("ServerCore")]
    public class ServerCoreTests : IDisposable
    {
        private static readonly string BaseDirectory = ServerCoreFiles.BaseDirectory, DataFolder = ServerCoreFiles.DataFolder;
        // the program's Data folder ships Groups.xml, ManagedPolicies.xml and Policies.xml: they are put back afterwards
        private readonly ServerCoreFiles _files = new ServerCoreFiles("SettingsV2.xml", "Groups.xml", "ManagedPolicies.xml", "Licence.xml", "Policies.xml");
        private readonly ConnectionServiceServer _connectionService = new ConnectionServiceServer();
        private readonly WebEndpoint _endpoint = new WebEndpoint();
        private readonly TaltetraServer _server = TaltetraServerInstance.TaltetraServer;
        private readonly HttpClient _http = new HttpClient { BaseAddress = new Uri("http://localhost:61060/") };
        private bool _stopped;

        public ServerCoreTests()
        {
            MonoTrustStore.Trust(_connectionService.Certificate);
            var settings = new clsTaltetraSettings { ConsolePassword = "pw" };
            settings.ConsoleAccessRights.AddAccessRight(new clsAccessRight2 { EntityName = "head", CanUseLogViewer = 1, CanUseAllowList = true, CanUseBlockList = true, GroupsConsoleCanAccess = { new clsGroupsAccess("Year 7", AccessType.GroupAccessFull) } });
            settings.ConsoleAccessRights.AddAccessRight(new clsAccessRight2 { EntityName = "teacher" });
            settings.ConsoleAccessRights.AddAccessRight(new clsAccessRight2 { EntityName = "deputy", CanUseLogViewer = 1, FullAccess = true });
            settings.Save(Path.Combine(DataFolder, clsTaltetraSettings.SettingsFileName));
            var groups = new clsGroups(Path.Combine(DataFolder, clsGroups.GroupsFileName));
            groups.Add(new clsGroup { GroupNameAndType = { GroupGUID = "g-1", GroupName = "Year 7" } });
            groups.SaveChanges();
            File.WriteAllText(Path.Combine(DataFolder, clsApplicationData.ManagedPoliciesFileName),
                "<ManagedPolicies><ManagedPolicy><UUID>6f1c2a9e-1111-4222-8333-944455556666</UUID><Name>Exam mode</Name><Version>3</Version>" +
                "<Time>2026-01-02T03:04:05</Time><Salt>0a0b0c0d0e0f1011</Salt><Items /><FormatVersion>2</FormatVersion></ManagedPolicy></ManagedPolicies>");
            // the server's licence record without an expiry date: it names the server but licenses nothing
            File.WriteAllText(Path.Combine(DataFolder, clsLicence2.LicenceFileName), "<Licence><EstablishmentName>School</EstablishmentName><ActivationCode>SCHOOL-1</ActivationCode></Licence>");
            File.WriteAllText(Path.Combine(BaseDirectory, "config.json"), new JObject
            {
                ["connection_service"] = new JObject { ["ServiceUrl"] = _connectionService.Url },
                ["licence_server"] = new JObject { ["Url"] = "http://127.0.0.1:" + ServerCoreFiles.ClosedPort() },
                ["client_listener"] = new JObject { ["Port"] = 0 }
            }.ToString());
            _endpoint.Run();
            _server.StartNow("AlroRia", _endpoint);
        }

        public void Dispose()
        {
            Stop();
            MonoTrustStore.Untrust(_connectionService.Certificate);
            _connectionService.Dispose();
            _files.Dispose();
        }

        private void Stop()
        {
            if (_stopped) return;
            _stopped = true;
            _server.StopNow();
            _endpoint.Dispose();
        }

        private static void WaitFor(Func<bool> condition)
        {
            var until = DateTime.UtcNow.AddSeconds(20);
            while (!condition())
            {
                Assert.True(DateTime.UtcNow < until, "timed out");
                Thread.Sleep(50);
            }
        }

        private HttpResponseMessage Send(HttpMethod method, string path, string user = "head", string password = "pw", string body = null)
        {
            var request = new HttpRequestMessage(method, path);
            if (user != null)
            {
                request.Headers.Authorization = new AuthenticationHeaderValue("Basic", Convert.ToBase64String(Encoding.UTF8.GetBytes(user + ":" + password)));
                request.Headers.Add("user", user);
            }
            if (body != null)
                request.Content = new StringContent(body, Encoding.UTF8, "application/json");
            return _http.SendAsync(request).Result;
        }

        private JObject Json(HttpResponseMessage response) => JObject.Parse(response.Content.ReadAsStringAsync().Result);

        // AlroRia started again after its settings and config.json changed
        private void StartAgain(Action<clsTaltetraSettings> changeSettings, Action<JObject> changeConfig)
        {
            _server.StopNow();
            var settingsFile = Path.Combine(DataFolder, clsTaltetraSettings.SettingsFileName);
            var settings = clsTaltetraSettings.Load(settingsFile);
            changeSettings(settings);
            settings.Save(settingsFile);
            var config = JObject.Parse(File.ReadAllText(ServerCoreFiles.ConfigFile));
            changeConfig(config);
            File.WriteAllText(ServerCoreFiles.ConfigFile, config.ToString());
            _server.StartNow("AlroRia", _endpoint);
        }

        [Fact]
        public void ManagedPoliciesOfTheServerAreListed()
        {
            var answer = Json(Send(HttpMethod.Get, "managedpolicies"));

            Assert.Equal(1, (int)answer["data"]["total"]);
            Assert.Equal(new JObject { ["name"] = "Exam mode", ["version"] = 3, ["formatVersion"] = 2, ["guid"] = "6f1c2a9e-1111-4222-8333-944455556666" }.ToString(),
                answer["data"]["managedpolicies"][0].ToString());
        }

        [Theory]
        [InlineData(null, null)]
        [InlineData("head", "wrong")]
        [InlineData("teacher", "pw")]
        public void WithoutThePasswordOrLogViewerRightsTheAnswerIsTheJson401(string user, string password)
        {
            var response = Send(HttpMethod.Get, "managedpolicies", user, password);

            Assert.Equal(HttpStatusCode.Unauthorized, response.StatusCode);
            Assert.Equal("Basic", response.Headers.WwwAuthenticate.Single().Scheme);
            Assert.Equal(new JObject { ["success"] = false, ["message"] = "Unauthorized" }.ToString(), Json(response).ToString());
        }

        [Fact]
        public void ConnectionServiceApiRoutesReachTheServersControllers()
        {
            var routes = Json(Send(HttpMethod.Get, "connection-service-api/routes"))["data"]["routes"];
            Assert.Contains(routes, r => (string)r["route"] == "Get:AvailableGroups" && (string)r["url"] == "http://localhost:61060/connection-service-api/route/AvailableGroups");

            var groups = Json(Send(HttpMethod.Get, "connection-service-api/route/AvailableGroups?initialGuid=&count=5"))["data"]["response"];
            Assert.Equal("Year 7", (string)groups["data"].Single()["name"]);
            var deputysGroups = Json(Send(HttpMethod.Get, "connection-service-api/route/AvailableGroups?initialGuid=&count=5", "deputy"))["data"]["response"];
            Assert.Contains("Year 7", deputysGroups["data"].Select(g => (string)g["name"]));

            var started = Json(Send(HttpMethod.Post, "connection-service-api/route/lessons/start", body: "{\"headers\":{\"user\":\"head\"},\"data\":{\"groupGuid\":\"g-1\",\"expiryTime\":\"2099-01-01T10:00:00\"}}"))["data"]["response"];
            Assert.True((bool)started["success"]);
            Assert.Equal(new DateTime(2099, 1, 1, 10, 0, 0), _server.ApplicationData.Groups.GroupFromGuid("g-1").Lesson.LessonExpiry);

            var unknown = Json(Send(HttpMethod.Get, "connection-service-api/route/no-such-route"));
            Assert.Equal("Route not recognised: no-such-route", (string)unknown["message"]);

            Send(HttpMethod.Post, "connection-service-api/user/unauthorizedcreate", body: "{\"request\":{\"users\":[\"newteacher\"],\"groupIDs\":[\"g-1\"]}}");
            Assert.Equal("Year 7", _server.ApplicationData.TaltetraSettings.ConsoleAccessRights.GetAccessRightForEntity("newteacher").GroupsConsoleCanAccess.Single().GroupName);
        }

        [Fact]
        public void AGroupCreatedThroughTheWebEndpointGetsItsAllowListAndItsLessonExpires()
        {
            var deputy = _server.ApplicationData.TaltetraSettings.ConsoleAccessRights.GetAccessRightForEntity("deputy");
            deputy.CanUseAllowList = deputy.CanUseBlockList = true;
            JToken Route(string route, object data) => Json(Send(HttpMethod.Post, "connection-service-api/route/" + route, "deputy",
                body: JObject.FromObject(new { headers = new { user = "deputy" }, data }).ToString()))["data"]["response"];
            var group = new { id = "gc-35", name = "Maths 7A", origin = "Google", type = "UserGroup", usersWithAccess = new string[0], members = new object[0] };

            Assert.True((bool)Route("groups/create", new { request = new { groups = new[] { group } } })["success"], "create");
            Assert.True((bool)Route("lessons/start", new { groupGuid = "gc-35", expiryTime = DateTime.UtcNow.AddSeconds(3) })["success"], "start");
            Assert.True((bool)Route("manage/add-allowed-website", new { groupGuid = "gc-35", allowedWebsite = new { item = "example.org" } })["success"], "allow");

            WaitFor(() => _server.ApplicationData.Groups.GroupFromGuid("gc-35").Lesson == null);
            Assert.Empty(new clsPolicies(Path.Combine(DataFolder, clsPolicies.PoliciesFileName)).FindPolicy("<Maths 7A Allow List>").AllowList);
        }

        private class Client : IClient
        {
            private readonly Action<Client, string, string> _receive;
            public Client(int id, Action<Client, string, string> receive) { ID = id; _receive = receive; }
            public int ID { get; }
            public string ComputerName => "PC" + ID;
            public string UserName => "user" + ID;
            public string UserFullName => "";
            public int SessionID => 1;
            public StatusType Status => StatusType.Online;
            public ClientType TypeOfClient => ClientType.Student;
            public OperatingSystemType OperatingSystem => OperatingSystemType.Windows;
            public string ClientVersionAsString => "1.0";
            public DateTime LastCommunicatedAtUtc => DateTime.UtcNow;
            public void SendMessageToClient(string messageName, string message) => _receive(this, messageName, message);
        }

        [Fact]
        public void ConsoleAndExamMessagesAreAnsweredThroughTheServersDispatch()
        {
            var answers = new List<Tuple<string, string>>();
            Action<Client, string, string> receive = (c, name, data) =>
            {
                if (name == "INFO_GET")
                    _server.MessageHandler.HandleReceivedData("INFO_GET_RESPONSE\x02{\"os\":\"Windows 1" + c.ID + "\"}", c.ID);
                else if (c.ID == 1)
                    lock (answers) answers.Add(Tuple.Create(name, data));
            };
            Client console = new Client(1, receive), workstation = new Client(2, receive);
            _server.Clients.Add(console);
            _server.Clients.Add(workstation);
            try
            {
                _server.MessageHandler.HandleReceivedData("GET_GROUPS_HASH\x01-1\x02", console.ID);
                _server.MessageHandler.HandleReceivedData("INFO_GET\x02", console.ID);
                _server.MessageHandler.HandleReceivedData("GetMassStore\x02", console.ID);
                WaitFor(() => { lock (answers) return answers.Count == 3; });
            }
            finally
            {
                _server.Clients.Remove(console);
                _server.Clients.Remove(workstation);
            }
            Assert.Equal(Tuple.Create("GET_GROUPS_HASH", _server.ApplicationData.Groups.GroupsMD5Hash), answers[0]);
            var information = JObject.Parse(answers.Single(a => a.Item1 == "INFO_GET_RESPONSE").Item2)["clientInformation"];
            Assert.Equal("Windows 12", (string)information.Single(i => (int)i["clientId"] == 2)["os"]);
            Assert.StartsWith("GetMassStore\x01", answers.Single(a => a.Item1 == "GetMassStore").Item2);
        }

        [Fact]
        public void CleverMessagesAreAnsweredThroughTheDispatchAndNeedTheLicenceServersToken()
        {
            var answers = new List<Tuple<string, string>>();
            var console = new Client(1, (c, name, data) => { lock (answers) answers.Add(Tuple.Create(name, data)); });
            _server.Clients.Add(console);
            try
            {
                _server.MessageHandler.HandleReceivedData("CLEVER_GET_INFO\u0002district-1", console.ID);
            }
            finally
            {
                _server.Clients.Remove(console);
            }
            Assert.Equal("CLEVER_GET_INFO", answers.Single().Item1);
            Assert.Equal("Unable to retrieve district app token", (string)JObject.Parse(answers.Single().Item2)["ErrorMessage"]);
        }

        [Fact]
        public void TheRoutesOfTheOtherControllersAreReached()
        {
            Assert.Equal("School", (string)Json(Send(HttpMethod.Get, "connection-service-api/route/details"))["data"]["response"]["data"]["establishmentname"]);
            var subscribed = Json(Send(HttpMethod.Post, "connection-service-api/route/serverevents/lesson-started", body: "{\"headers\":{\"user\":\"teacher\"},\"data\":{\"filterId\":\"f-1\",\"groupGuid\":\"g-1\"}}"));
            Assert.Equal("Unauthorized access", (string)subscribed["data"]["response"]["description"]);
        }

        [Fact]
        public void TheConnectionServiceClientConnectsAndDisconnectsOnRequest()
        {
            Assert.True((bool)Json(Send(HttpMethod.Get, "connect-to-connection-service"))["success"]);
            WaitFor(() => _connectionService.Connections.Values.Any(c => c.Stream != null));
            Assert.Equal("SCHOOL-1", _connectionService.Connections.Values.Single().LicenseKey);
            Assert.False(_server.ApplicationData.Licence.ValidLicence);

            Assert.True((bool)Json(Send(HttpMethod.Get, "disconnect-from-connection-service"))["success"]);
            WaitFor(() => _connectionService.Connections.Values.All(c => c.Stream == null));
        }

        // a route as the cloud requests it through the connection service, with the access token the server gives the user
        private JToken CloudRoute(string route, string user, object data)
        {
            if (!_connectionService.Connections.Values.Any(c => c.Stream != null))
            {
                Send(HttpMethod.Get, "connect-to-connection-service");
                WaitFor(() => _connectionService.Connections.Values.Any(c => c.Stream != null));
            }
            var token = route == "Post:user/authorize" ? null : (string)CloudRoute("Post:user/authorize", user, new { identity = new { email = user } })["data"]["token"];
            var id = Guid.NewGuid();
            _connectionService.Request(route, id, new JObject { ["headers"] = new JObject { ["user"] = user, ["accesstoken"] = token }, ["data"] = JObject.FromObject(data) });
            Reply reply = null;
            WaitFor(() => (reply = _connectionService.Replies.FirstOrDefault(r => (string)r.Body["Metadata"]["RequestId"] == id.ToString())) != null);
            return reply.Body["Result"];
        }

        [Fact]
        public void AFullAccessUserHasTheFeaturePermissionsOfTheRoutes()
        {
            _server.ApplicationData.TaltetraSettings.ConsoleAccessRights.AddAccessRight(new clsAccessRight2 { EntityName = "principal", FullAccess = true });

            Assert.Equal(_server.ApplicationData.Groups.CopyOfGroupList.Count, (int)CloudRoute("Get:stats/group-count", "principal", new { })["data"]);
            Assert.Contains("missing permission in console access rights", (string)CloudRoute("Get:stats/group-count", "head", new { })["description"]);
        }

        [Fact]
        public void AnAgentOnTheClientListenerIsConnectedForItsPeerConnectionOffer()
        {
            _server.ApplicationData.TaltetraSettings.ConsoleAccessRights.AddAccessRight(new clsAccessRight2
                { EntityName = "principal", FullAccess = true, BypassRemoteControlSecurity = true, GroupsConsoleCanAccess = { new clsGroupsAccess("Year 7", AccessType.GroupAccessFull) } });
            _server.ApplicationData.Groups.GroupFromGuid("g-1").GroupMembers.Add(new clsGroup.clsGroupMember { MemberName = Environment.MachineName, MemberFilterType = FilterType.Computer_Name });
            var pump = new ClientRequestAdapter();
            pump.AddRequestHandler("EnableWebRtc", (data, responder) => responder.SendResponse("OK"));
            pump.AddRequestHandler("GetPeerConnectionOffer", (data, responder) => responder.SendResponse("offer-sdp"));
            var agent = new ServerLink("127.0.0.1", _server.ClientListener.Port);
            pump.WireUpSendMessage(message => agent.Send(message) ? "" : null);
            agent.MessageReceived += message => TaltetraClientSVC.Program.Dispatch(pump, message);
            agent.Start();
            try
            {
                WaitFor(() => _server.Clients.ClientList.Any());
                var offer = CloudRoute("Get:client/PeerConnectionOffer", "principal",
                    new { clientId = _server.Clients.ClientList.Single().ID, connectionId = "c1", iceServers = new[] { "stun:127.0.0.1" } });

                Assert.True((bool)offer["success"], offer.ToString());
                Assert.Equal("offer-sdp", (string)offer["data"]["response"]);
            }
            finally
            {
                agent.Stop();
            }
            WaitFor(() => !_server.Clients.ClientList.Any());
        }

        [Fact]
        public void TwoAnnouncedAgentsAreCountedAsConnectedByTheActiveClientsStats()
        {
            var agents = new[] { new ServerLink("127.0.0.1", _server.ClientListener.Port), new ServerLink("127.0.0.1", _server.ClientListener.Port) };
            foreach (var agent in agents) agent.Start();
            try
            {
                WaitFor(() => _server.Clients.ClientList.Count() == 2);
                var counts = Json(Send(HttpMethod.Get, "connection-service-api/route/stats/clients-os-active", "deputy"))["data"]["response"];

                Assert.Equal(2, (int)counts["data"]["Windows"]);
            }
            finally
            {
                foreach (var agent in agents) agent.Stop();
            }
            WaitFor(() => !_server.Clients.ClientList.Any());
        }

        [Fact]
        public void ALockOfAnAgentAndItsDisconnectAreSentAsTheFiltersServerEvents()
        {
            _server.ApplicationData.TaltetraSettings.ConsoleAccessRights.AddAccessRight(new clsAccessRight2
                { EntityName = "principal", FullAccess = true, GroupsConsoleCanAccess = { new clsGroupsAccess("Year 7", AccessType.GroupAccessFull) } });
            _server.ApplicationData.Groups.GroupFromGuid("g-1").GroupMembers.Add(new clsGroup.clsGroupMember { MemberName = Environment.MachineName, MemberFilterType = FilterType.Computer_Name });
            var agent = new ServerLink("127.0.0.1", _server.ClientListener.Port);
            agent.Start();
            JObject Event(string filterId) => _connectionService.ServerEvents.FirstOrDefault(e => (string)e["filterid"] == filterId);
            try
            {
                WaitFor(() => _server.Clients.ClientList.Any());
                var id = _server.Clients.ClientList.Single().ID;
                CloudRoute("Post:serverevents/AddGroupClientLockedStatus", "principal", new { filterId = "f-lock", groupGuid = "g-1" });
                CloudRoute("Post:serverevents/AddClientEventFilter", "principal", new { filterId = "f-client", clientIds = new[] { id.ToString() } });

                Assert.True((bool)CloudRoute("Post:manage/lockscreen", "principal", new { clients = new[] { new { id } }, timeoutMins = 5, reason = "focus" })["success"]);

                WaitFor(() => Event("f-lock") != null);
                var locked = Event("f-lock")["data"];
                Assert.Equal(("g-1", "lockedscreens", 1, id), ((string)locked["groupguid"], (string)locked["statustype"], (int)locked["clientcount"], (int)locked["clientids"].Single()));
                agent.Stop();
                WaitFor(() => Event("f-client") != null);
                Assert.Equal("STATUS_OFFLINE", (string)Event("f-client")["data"].Single()["status"]);
            }
            finally
            {
                agent.Stop();
            }
        }

        [Fact]
        public void WithMtaEnabledTheDeviceClientAnswersTheDeviceApisRequestsUntilDisconnected()
        {
            StartAgain(s => { }, c => { c["connection_service"]["MtaEnabled"] = true; c["connection_service"]["EnrollmentUrl"] = _connectionService.Url; });

            Assert.True((bool)Json(Send(HttpMethod.Get, "connect-to-connection-service"))["success"]);
            _connectionService.Queue("SCHOOL-1", ConnectionServiceClientTests.LegacyRequest("tx-1", "Get:routes", new JObject { ["data"] = new JObject() }));
            WaitFor(() => _connectionService.DeviceResponses.Count == 1);
            var routes = JObject.Parse((string)_connectionService.DeviceResponses.Single()["response"])["Result"]["data"];
            Assert.Contains("Get:AvailableGroups", routes.Select(r => (string)r));

            Send(HttpMethod.Get, "disconnect-from-connection-service");
            WaitFor(() =>
            {
                var polls = _connectionService.DeviceTokens.Count;
                Thread.Sleep(300);
                return polls == _connectionService.DeviceTokens.Count;
            });
        }

        [Fact]
        public void TheNightlyExpiryDeletesTheLogsOlderThanTheServersLogLifetime()
        {
            var logs = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "serverlogs-" + Guid.NewGuid().ToString("N"))).FullName;
            string Images(int daysAgo) => Directory.CreateDirectory(Path.Combine(logs, "Images", DateTime.Now.AddDays(-daysAgo).ToString("yyyy-MM-dd"))).FullName;
            string expired = Images(91), kept = Images(89);
            try
            {
                StartAgain(s => s.LogFileLocation = logs, c => { });
                var warehouse = (DorsaTra.AccessProxy)typeof(TaltetraServer).GetField("_accessProxy", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(_server);

                warehouse.BackupManager.PerformExpiry();

                Assert.False(Directory.Exists(expired));
                Assert.True(Directory.Exists(kept));
            }
            finally
            {
                Stop();
                DorsaTra.DataAccess.WarehouseLogs.WHLLayer.Shutdown();
                // the warehouse's start may still be writing its stores in the background
                SpinWait.SpinUntil(() => { try { Directory.Delete(logs, true); return true; } catch (IOException) { return false; } }, 20000);
            }
        }

        [Fact]
        public void StopNowEndsTheConnectionAndTheEndpoint()
        {
            Send(HttpMethod.Get, "connect-to-connection-service");
            WaitFor(() => _connectionService.Connections.Values.Any(c => c.Stream != null));

            Stop();

            WaitFor(() => _connectionService.Connections.Values.All(c => c.Stream == null));
            Assert.ThrowsAny<Exception>(() => Send(HttpMethod.Get, "managedpolicies"));
        }
    }
}
