using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Security.Claims;
using System.Text;
using System.Threading;
using ApplicationDataDLL;
using ConnectionService;
using ConnectionServiceClient;
using ConnectionServiceClient.Models;
using ConnectionServiceClient.Receivers;
using ConnectionServiceClient.Services;
using GarneRo.Core;
using Newtonsoft.Json.Linq;
using Product.Tests.CloudClients;
using Taltetra.Device.Client.Models;
using Taltetra.Service.Roles.Models;
using Taltetra.Service.Users.Models;
using Xunit;

namespace Product.Tests.Connection
{
    public class ConnectionServiceClientTests : IDisposable
    {
        private const string Teacher = "teacher@school.example", Pupil = "pupil@school.example";

        public class LessonsController
        {
            [ConnectionServiceGet("lessons")]
            public object GetLessons(RequestContext context, int count, string room = "R1") => new { user = context.User, count, room };

            [ConnectionServiceGet("logs", RequiredPermissions = new[] { FeaturePermission.LogViewerRead })]
            public object GetLogs() => new { logs = 1 };

            [ConnectionServiceRoute("ping", false)]
            public object Ping() => new { pong = true };

            [ConnectionServiceGet("me")]
            public object Me(RequestContext context) => new { user = context.User };

            [ConnectionServicePost("lessons")]
            public object PostLesson(string name) => throw new InvalidOperationException("no lesson " + name);
        }

        private class Clock : ITimeProvider
        {
            public DateTime UtcNow { get; set; } = DateTime.UtcNow;
            public DateTime Now => UtcNow.ToLocalTime();
        }

        private class UserSearch : IConsoleUserSearch
        {
            public string FindConsoleUsername(string fullyQualifiedUser) => fullyQualifiedUser.Split('@')[0];
            public object FindAccessRights(string fullyQualifiedUser) => null;
        }

        private readonly ConnectionServiceServer _server = new ConnectionServiceServer();
        private readonly Clock _clock = new Clock();
        private readonly UserAccessTokenService _tokens;
        private readonly clsConsoleAccessRights _consoleRights = new clsConsoleAccessRights();
        private readonly ConsoleGateKeeper _gateKeeper;
        private readonly List<IDisposable> _toDispose = new List<IDisposable>();

        public ConnectionServiceClientTests()
        {
            MonoTrustStore.Trust(_server.Certificate);
            _consoleRights.AddAccessRight(new clsAccessRight2 { EntityName = Teacher, CanUseLogViewer = 1 });
            _consoleRights.AddAccessRight(new clsAccessRight2 { EntityName = Pupil });
            _gateKeeper = new ConsoleGateKeeper(() => _consoleRights.EveryonHasFullAccess, email => _consoleRights.GetAccessRightForEntity(email) != null);
            _tokens = new UserAccessTokenService(() => "LIC-1", () => "a security key of thirty-two bytes!", (data, key) => data, (data, key) => data,
                _clock, (user, permission) => user == "teacher" && permission == FeaturePermission.LogViewerRead, new UserSearch());
        }

        public void Dispose()
        {
            _toDispose.ForEach(d => d.Dispose());
            MonoTrustStore.Untrust(_server.Certificate);
            _server.Dispose();
        }

        private static void WaitFor(Func<bool> condition)
        {
            var until = DateTime.UtcNow.AddSeconds(20);
            while (!condition())
            {
                Assert.True(DateTime.UtcNow < until, "timed out");
                Thread.Sleep(20);
            }
        }

        private Configuration Config(string licenseKey = "LIC-1") =>
            new Configuration { ServiceUrl = _server.Url, LicenseKey = licenseKey, Version = "9.1", OrganisationId = "org-1", SharedSecret = "s", EnrollmentUrl = _server.Url };

        private RequestBindings Bindings(Configuration config) =>
            new RequestBindings(_tokens, _gateKeeper, new BoundRoutesService(), new RequestContextBuilder(new UserSearch()), config);

        private CloudConnectorFactory LegacyFactory(Configuration config, RequestBindings bindings) =>
            new CloudConnectorFactory(config, bindings, () => "conn-token",
                new ServerEventMessageBuilder(new Compressor(), new ConnectionServiceClient.JsonSerializer(), 1000, new MessageIdProvider()), () => true);

        private ICloudConnector ConnectLegacy(RequestBindings bindings)
        {
            var connector = LegacyFactory(Config(), bindings).Build();
            _toDispose.Add(connector);
            connector.Connect();
            WaitFor(() => connector.IsConnected);
            return connector;
        }

        private string Token(string email) =>
            _tokens.GenerateTokenWithExpiry(new ClaimsIdentity(new[] { new Claim(ClaimTypes.NameIdentifier, email) })).Item1;

        private JObject Request(string email, object data) =>
            new JObject { ["headers"] = new JObject { ["accesstoken"] = Token(email), ["user"] = email }, ["data"] = JObject.FromObject(data) };

        private Reply ReplyTo(Guid id)
        {
            Reply reply = null;
            WaitFor(() => (reply = _server.Replies.FirstOrDefault(r => (string)r.Body["Metadata"]["RequestId"] == id.ToString())) != null);
            return reply;
        }

        [Fact]
        public void RoutesOfAControllerAnswerThroughTheConnectionService()
        {
            var bindings = Bindings(Config());
            bindings.ImportRoutes(new LessonsController());
            ConnectLegacy(bindings);
            var connectionId = _server.Connections.Keys.Single();
            Guid allowed = Guid.NewGuid(), refused = Guid.NewGuid(), failing = Guid.NewGuid(), open = Guid.NewGuid(), noData = Guid.NewGuid();

            _server.Request("Get:lessons", allowed, Request(Teacher, new { count = 3 }));
            _server.Request("Get:lessons", refused, Request("head@school.example", new { count = 3 }));
            _server.Request("Post:lessons", failing, Request(Teacher, new { name = "maths" }));
            _server.Request("ping", open, new JObject());
            _server.Request("Get:me", noData, new JObject { ["headers"] = new JObject { ["accesstoken"] = Token(Teacher), ["user"] = Teacher } });

            var ok = ReplyTo(allowed);
            Assert.Equal(("ok", connectionId), (ok.Kind, ok.ConnectionId));
            Assert.Equal("Get:lessons", (string)ok.Body["Metadata"]["RequestResponse"]);
            Assert.Equal(new JObject { ["user"] = "teacher", ["count"] = 3, ["room"] = "R1" }.ToString(), ok.Body["Result"].ToString());
            var no = ReplyTo(refused).Body["Result"];
            Assert.Equal((false, "NotAuthorized", "User is no longer authorized"), ((bool)no["success"], (string)no["authstatus"], (string)no["description"]));
            var error = ReplyTo(failing);
            Assert.Equal("error", error.Kind);
            Assert.Contains("no lesson maths", (string)error.Body["Exception"]["Message"]);
            Assert.True((bool)ReplyTo(open).Body["Result"]["pong"]);
            Assert.Equal("teacher", (string)ReplyTo(noData).Body["Result"]["user"]);
        }

        [Fact]
        public void AStaffMemberWithoutTheRoutesPermissionIsRefused()
        {
            var bindings = Bindings(Config());
            bindings.ImportRoutes(new LessonsController());
            ConnectLegacy(bindings);
            Guid pupil = Guid.NewGuid(), teacher = Guid.NewGuid(), noToken = Guid.NewGuid();

            _server.Request("Get:logs", pupil, Request(Pupil, new { }));
            _server.Request("Get:logs", teacher, Request(Teacher, new { }));
            _server.Request("Get:logs", noToken, new JObject { ["headers"] = new JObject { ["user"] = Teacher } });

            var refused = ReplyTo(pupil).Body["Result"];
            Assert.Equal("NotAuthorized", (string)refused["authstatus"]);
            Assert.Contains("missing permission in console access rights", (string)refused["description"]);
            Assert.Equal(1, (int)ReplyTo(teacher).Body["Result"]["logs"]);
            Assert.Equal("Missing access token in headers for route requiring authorization", (string)ReplyTo(noToken).Body["Result"]["description"]);
        }

        [Fact]
        public void TheLegacyConnectorNeedsALicenceKeyAndConnectsWithIt()
        {
            Assert.Throws<ArgumentException>(() => LegacyFactory(Config(""), Bindings(Config(""))).Build());
            var http = Config();
            http.ServiceUrl = http.ServiceUrl.Replace("https:", "http:");
            Assert.Throws<ArgumentException>(() => LegacyFactory(http, Bindings(http)).Build());
            var keyless = new CloudConnectorWatchdog(null, LegacyFactory(Config(""), Bindings(Config(""))), c => { });
            keyless.ConnectIfRequired();
            keyless._secondsToHeartbeatTimeout = 1;
            keyless.TimerCallback(null);
            Assert.Null(keyless.GetCloudConnector());
            keyless.DisconnectIfRequired();

            var connector = ConnectLegacy(Bindings(Config()));
            var connection = _server.Connections.Values.Single();
            Assert.Equal(("LIC-1", "9.1", "conn-token"), (connection.LicenseKey, connection.Version, connection.Token));

            var bytes = new byte[6000];
            new Random(1).NextBytes(bytes);
            var data = Convert.ToBase64String(bytes);
            connector.SendEvent(new ServerEvent { FilterId = "f-1", FilterType = "screens", SequenceNumber = 4, Data = data, LicenseKey = "LIC-1" }).Wait();
            connector.SendHeartbeat();

            WaitFor(() => _server.ServerEvents.Count == 1 && _server.Heartbeats.Count == 1);
            var received = _server.ServerEvents.Single();
            Assert.True((int)received["chunks"] > 5);
            Assert.Equal(("f-1", 4, data), ((string)received["filterid"], (int)received["sequenceno"], (string)received["data"]));
            Assert.Equal("LIC-1", _server.Heartbeats.Single());
        }

        [Fact]
        public void TheWatchdogConnectsHeartbeatsAndReconnectsAfterATimeout()
        {
            var config = Config();
            var bindings = Bindings(config);
            var built = new List<ICloudConnector>();
            var watchdog = new CloudConnectorWatchdog(bindings, LegacyFactory(config, bindings), built.Add);
            try
            {
                watchdog.ConnectIfRequired();
                WaitFor(() => watchdog.GetCloudConnector()?.IsConnected == true);

                for (var i = 0; i < 60; i++)
                    watchdog.TimerCallback(null);
                WaitFor(() => _server.Heartbeats.Count > 0 && watchdog._secondsToHeartbeatTimeout > 120);

                _server.AnswerHeartbeats = false;
                watchdog._secondsToHeartbeatTimeout = 1;
                watchdog.TimerCallback(null);
                watchdog._secondsToHeartbeatTimeout = 1;
                watchdog.TimerCallback(null);
                WaitFor(() => built.Count == 2 && built[1].IsConnected && watchdog.GetCloudConnector() == built[1]);
                Assert.False(built[0].IsConnected);
                Assert.Equal(2, _server.Connections.Count);
            }
            finally
            {
                watchdog.DisconnectIfRequired();
                watchdog.TimerCallback(null);
            }
        }

        private clsApplicationData AppData()
        {
            var data = new clsApplicationData(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString()));
            data.TaltetraSettings.CloudConfiguration.ConsoleAccessRightsDomain = "@school.example";
            data.Groups.Add(new clsGroup { Name = "Year 7" });
            return data;
        }

        private ICloudConnector ConnectMta(clsApplicationData data, List<RouteBinding> extraRoutes)
        {
            var config = Config("DEV-1");
            config.Toggles.Permissions = true;
            var factory = new MtaCloudConnectorFactory(config, _tokens, _gateKeeper, new RequestContextBuilder(new UserSearch()),
                new List<object> { new LessonsController() }, extraRoutes, new BoundRoutesService(), data, _consoleRights, () => "device-token");
            var watchdog = new CloudConnectorWatchdog(null, factory, c => { });
            watchdog.ConnectIfRequired();
            WaitFor(() => watchdog.GetCloudConnector()?.IsConnected == true);
            watchdog.TimerCallback(null);
            var connector = watchdog.GetCloudConnector();
            Assert.Equal(StatusCode.Connected, connector.Status.StatusCode);
            _toDispose.Add(new Disconnect(watchdog));
            return connector;
        }

        // the watchdog ends the connector as the server's disconnect does
        private class Disconnect : IDisposable
        {
            private readonly CloudConnectorWatchdog _watchdog;
            public Disconnect(CloudConnectorWatchdog watchdog) => _watchdog = watchdog;
            public void Dispose()
            {
                _watchdog.DisconnectIfRequired();
                _watchdog.TimerCallback(null);
            }
        }

        private static string Compressed(JObject request)
        {
            using (var bytes = new MemoryStream())
            {
                using (var zip = new GZipStream(bytes, CompressionMode.Compress))
                    zip.Write(Encoding.UTF8.GetBytes(request.ToString()), 0, Encoding.UTF8.GetByteCount(request.ToString()));
                return Convert.ToBase64String(bytes.ToArray());
            }
        }

        internal static JObject LegacyRequest(string transactionId, string route, JObject parameters) => new JObject
        {
            ["type"] = "legacyRequest", ["transactionId"] = transactionId,
            ["request"] = new JObject { ["okReplyUrl"] = "reply/ok", ["errorReplyUrl"] = "reply/error", ["edProRequest"] = route, ["params"] = Compressed(parameters) }
        };

        [Fact]
        public void TheMultiTenantConnectorAnswersLegacyRequestsAndSendsEvents()
        {
            var connector = ConnectMta(AppData(), new List<RouteBinding> { RouteBinding.BuildUnauthorized("Extra", r => new JObject { ["extra"] = r["data"]["n"] }) });

            _server.Queue("DEV-1", LegacyRequest("tx-1", "Get:lessons", Request(Teacher, new { count = 2, room = "Lab" })));
            _server.Queue("DEV-1", LegacyRequest("tx-2", "Post:lessons", Request(Teacher, new { name = "art" })));
            _server.Queue("DEV-1", LegacyRequest("tx-3", "Extra", new JObject { ["data"] = new JObject { ["n"] = 5 } }));
            connector.SendEvent(new ServerEvent { FilterId = "f-2", Data = "x" }).Wait();

            WaitFor(() => _server.DeviceResponses.Count == 3 && _server.DeviceServerEvents.Count == 1);
            var responses = _server.DeviceResponses.ToDictionary(r => (string)r["correlationId"]);
            var ok = JObject.Parse((string)responses["tx-1"]["response"]);
            Assert.Equal(("reply/ok", "Get:lessons", "tx-1"), ((string)responses["tx-1"]["replyUrl"], (string)ok["Metadata"]["RequestResponse"], (string)ok["Metadata"]["RequestId"]));
            Assert.Equal(new JObject { ["user"] = "teacher", ["count"] = 2, ["room"] = "Lab" }.ToString(), ok["Result"].ToString());
            Assert.Equal("reply/error", (string)responses["tx-2"]["replyUrl"]);
            Assert.Equal(5, (int)JObject.Parse((string)responses["tx-3"]["response"])["Result"]["extra"]);
            Assert.Equal("f-2", (string)_server.DeviceServerEvents.Single()["filterid"]);
            Assert.All(_server.DeviceTokens, t => Assert.Equal("Bearer device-token", t));
        }

        private static UserModel User(string id, string email, string revision, params string[] roles) =>
            new UserModel { UserId = id, Email = email, Revision = revision, Roles = roles.ToList() };

        private static JObject State(params UserModel[] users) => new JObject
        {
            ["type"] = "permissionsState",
            ["state"] = JObject.FromObject(new PermissionsState
            {
                Users = users.ToDictionary(u => u.UserId),
                Roles = new Dictionary<string, RoleModel>
                {
                    ["controller"] = new RoleModel { RoleId = "controller", Permissions = new List<PermissionModel> { new PermissionModel { Area = "console", Key = "control" } } },
                    ["auditor"] = new RoleModel { RoleId = "auditor", Permissions = new List<PermissionModel> { new PermissionModel { Area = "logs", Key = "read" } } }
                }
            })
        };

        [Fact]
        public void CloudUsersAndRolesBecomeConsoleAccessRights()
        {
            _consoleRights.AddAccessRight(new clsAccessRight2 { EntityName = "head" });
            _consoleRights.AddAccessRight(new clsAccessRight2 { EntityName = "gone@school.example", IsCloudUser = true, CloudId = "u-gone" });
            ConnectMta(AppData(), new List<RouteBinding>());

            _server.Queue("DEV-1", new JObject
            {
                ["type"] = "permissionsMapping",
                ["mapping"] = new JObject { ["console.control"] = "AllowedToControl,BypassRemoteControlSecurity", ["logs.read"] = "CanUseLogViewer=2", ["bad"] = "BasicConsole" }
            });
            _server.Queue("DEV-1", State(User("u-1", "Head@school.example", "1", "controller", "auditor"), User("u-2", "second@school.example", "1", "auditor")));
            WaitFor(() => _consoleRights.Any(r => r.CloudId == "u-2"));

            Assert.Null(_consoleRights.GetAccessRightForEntity("head"));
            Assert.Null(_consoleRights.GetAccessRightForEntity("gone@school.example"));
            var head = _consoleRights.GetAccessRightForEntity("Head@school.example");
            Assert.False(head.BasicConsole);
            Assert.Equal((true, "u-1", "1", true, true, 2, true), (head.IsCloudUser, head.CloudId, head.Revision, head.AllowedToControl, head.BypassRemoteControlSecurity, head.CanUseLogViewer, head.FullAccess));
            Assert.Equal("Year 7", head.GroupsConsoleCanAccess.Single(g => g.AccessType == Definitions.AccessType.FullControl).GroupName);
            var second = _consoleRights.GetAccessRightForEntity("second@school.example");
            Assert.Equal((false, 2), (second.AllowedToControl, second.CanUseLogViewer));

            _server.Queue("DEV-1", State(User("u-1", "Head@school.example", "2", "auditor"), User("u-2", "second@school.example", "1", "auditor")));
            WaitFor(() => _consoleRights.GetAccessRightForEntity("Head@school.example").Revision == "2");
            Assert.False(_consoleRights.GetAccessRightForEntity("Head@school.example").AllowedToControl);
            Assert.Equal(1, _consoleRights.Filter(r => r.CloudId == "u-1").Count());
            Assert.Same(second, _consoleRights.GetAccessRightForEntity("second@school.example"));
        }

        [Fact]
        public void AccessTokensCarryTheUserAndExpire()
        {
            var token = Token(Teacher);

            Assert.Equal(Teacher, _tokens.GetIdentity(token).Email);
            Assert.True(_tokens.Validate(token, new[] { FeaturePermission.LogViewerRead }).Success);
            Assert.Contains("LogViewerFullAccess", _tokens.Validate(token, new[] { FeaturePermission.LogViewerFullAccess }).Message);
            var otherServer = new UserAccessTokenService(() => "LIC-2", () => "a security key of thirty-two bytes!", (d, k) => d, (d, k) => d, _clock, (u, p) => true, new UserSearch());
            Assert.False(otherServer.Validate(token, new FeaturePermission[0]).Success);
            Assert.Equal("", otherServer.GetIdentity(token).Email);
            _clock.UtcNow = _clock.UtcNow.AddHours(1).AddMinutes(1);
            Assert.Equal((false, "Access token has expired"), (_tokens.Validate(token, new FeaturePermission[0]).Success, _tokens.Validate(token, new FeaturePermission[0]).Message));
        }

        [Fact]
        public void TheTokenLifetimeIsReadFromItsFile()
        {
            var file = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "UserAccessTokenConfig.json");
            try
            {
                Assert.Equal(3600, UserAccessTokenConfig.Read().ExpirySecs);
                File.WriteAllText(file, "{\"expirysecs\": 120}");
                Assert.Equal(120, UserAccessTokenConfig.Read().ExpirySecs);
                File.WriteAllText(file, "{not json");
                Assert.Equal(3600, UserAccessTokenConfig.Read().ExpirySecs);
            }
            finally
            {
                File.Delete(file);
            }
        }

        [Fact]
        public void OnlyListedUsersReachTheConsoleAndRequestsNameTheirUser()
        {
            Assert.True(_gateKeeper.CanAccessConsole(new UserIdentity { Email = Teacher }));
            Assert.False(_gateKeeper.CanAccessConsole(new UserIdentity { Email = "head@school.example" }));
            _consoleRights.EveryonHasFullAccess = true;
            Assert.False(_gateKeeper.CanAccessConsole(new UserIdentity { Email = Teacher }));

            var context = new RequestContextBuilder(new UserSearch()).Build(new JObject { ["headers"] = new JObject { ["user"] = Teacher } });
            Assert.Equal(("teacher", Teacher), (context.User, context.FullyQualifiedUser));
            Assert.Null(new RequestContextBuilder(new UserSearch()).Build(new JObject()));
        }
    }
}
