using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Forms;
using ApplicationDataDLL;
using CyviVik;
using Definitions;
using MsmProfiles;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Server;
using Server.Reporting;
using ServerApp;
using Web;
using Xunit;
using Message = ServerApp.Message;
using InProcessConsole = Product.Tests.ServerApp.ServerAppInProcessTests.InProcessAdapter;

namespace Product.Tests.ServerCore
{
    // The console commands that 042's controllers, 039's profiles and 043's pages send to the server core started in this
    // process with its web endpoint (the connection-service-api routes reach the controllers as the cloud does).
    [Collection("ServerCore")]
    public class ConsoleCommandsTests : IDisposable
    {
        private class Workstation : IClient
        {
            public readonly ConcurrentQueue<Tuple<string, string>> Received = new ConcurrentQueue<Tuple<string, string>>();
            public int ID => 9105;
            public string ComputerName => "PC5";
            public string UserName => "amy";
            public string UserFullName => "";
            public int SessionID => 1;
            public StatusType Status => StatusType.StatusOK;
            public ClientType TypeOfClient => ClientType.Student;
            public OperatingSystemType OperatingSystem => OperatingSystemType.Windows;
            public string ClientVersionAsString => "1.0";
            public DateTime LastCommunicatedAtUtc => DateTime.UtcNow;
            public void SendMessageToClient(string messageName, string message) => Received.Enqueue(Tuple.Create(messageName, message));
        }

        private static readonly string DataFolder = ServerCoreFiles.DataFolder;
        private readonly ServerCoreFiles _files = new ServerCoreFiles("SettingsV2.xml", "Groups.xml", "Policies.xml", "Licence.xml", InsightReporting.CertificateInfoFileName);
        private readonly string _temp = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "consolecmds-" + Guid.NewGuid().ToString("N"))).FullName;
        private readonly WebEndpoint _endpoint = new WebEndpoint();
        private readonly TaltetraServer _server = TaltetraServerInstance.TaltetraServer;
        private readonly HttpClient _http = new HttpClient { BaseAddress = new Uri("http://localhost:61060/") };
        private readonly InProcessConsole _console;

        public ConsoleCommandsTests()
        {
            _files.DeleteAll();
            Directory.CreateDirectory(DataFolder);
            var settings = new clsTaltetraSettings { ConsolePassword = "pw" };
            settings.ConsoleAccessRights.AddAccessRight(new clsAccessRight2 { EntityName = "head", CanUseLogViewer = 1, GroupsConsoleCanAccess = { new clsGroupsAccess("Year 7", AccessType.GroupAccessFull) } });
            settings.Save(Path.Combine(DataFolder, clsTaltetraSettings.SettingsFileName));
            var groups = new clsGroups(Path.Combine(DataFolder, clsGroups.GroupsFileName));
            groups.Add(new clsGroup { GroupNameAndType = { GroupGUID = "g-1", GroupName = "Year 7", GroupType = GroupType.UserGroup },
                GroupMembers = { new clsGroup.clsGroupMember { MemberName = "amy", MemberFilterType = FilterType.ftUSER } } });
            groups.Add(new clsGroup { GroupNameAndType = { GroupGUID = "g-2", GroupName = "Detention", GroupType = GroupType.UserGroup } });
            groups.SaveChanges();
            File.WriteAllText(ServerCoreFiles.ConfigFile, new JObject
            {
                ["licence_server"] = new JObject { ["Url"] = "http://127.0.0.1:" + ServerCoreFiles.ClosedPort() },
                ["client_listener"] = new JObject { ["Port"] = 0 }
            }.ToString());
            _endpoint.Run();
            _server.StartNow("AlroRia", _endpoint);
            _console = new InProcessConsole(_server.MessageHandler);
            _server.Clients.Add(_console);
        }

        public void Dispose()
        {
            _server.Clients.Remove(_console);
            _server.StopNow();
            _endpoint.Dispose();
            _files.Dispose();
            Directory.Delete(_temp, true);
        }

        private JToken Route(string route, object data)
        {
            var request = new HttpRequestMessage(HttpMethod.Post, "connection-service-api/route/" + route)
            {
                Content = new StringContent(JsonConvert.SerializeObject(new { headers = new { user = "head" }, data }), Encoding.UTF8, "application/json")
            };
            request.Headers.Authorization = new AuthenticationHeaderValue("Basic", Convert.ToBase64String(Encoding.UTF8.GetBytes("head:pw")));
            request.Headers.Add("user", "head");
            return JObject.Parse(_http.SendAsync(request).Result.Content.ReadAsStringAsync().Result)["data"]["response"];
        }

        [Fact]
        public void GroupLockAndUnlock_ChangeTheGroupsActionListAndTellTheClients()
        {
            Assert.True((bool)Route("group/lock", new { groupId = "g-1" })["success"], "lock");

            var saved = new clsPolicies(Path.Combine(DataFolder, clsPolicies.PoliciesFileName)).FindPolicy("<Year 7 Action List>");
            Assert.Equal(PolicyActionType.Lock_Screen, saved.ActionsList.Single().ActionType);
            Assert.Equal("head", saved.ActionsList.Single().WhoAddedItem);
            var added = _console.Received.Single(m => m.Item1 == "ADDPOLICYITEM").Item2;
            Assert.StartsWith("<Year 7 Action List>\u0002<?xml", added);

            Assert.True((bool)Route("group/unlock", new { groupId = "g-1" })["success"], "unlock");

            Assert.Empty(_server.ApplicationData.Policies.FindPolicy("<Year 7 Action List>").ActionsList);
            Assert.Empty(new clsPolicies(Path.Combine(DataFolder, clsPolicies.PoliciesFileName)).FindPolicy("<Year 7 Action List>").ActionsList);
            Assert.Contains(_console.Received, m => m.Item1 == "REMOVEPOLICYITEM" && m.Item2.StartsWith("<Year 7 Action List>\u0002"));
        }

        [Fact]
        public void AProfileApplied_ChangesAndSavesTheMailServerSettings()
        {
            var profile = new Profile
            {
                Id = "1", Name = "Mail",
                Settings = new[] { new ProfileSettings { Name = "Mail Server", Settings = new[] {
                    new ProfileSetting { Name = "SMTP Port", Value = 587 }, new ProfileSetting { Name = "Enable TLS/SSL Authentication", Value = true },
                    new ProfileSetting { Name = "Mail server address/hostname", Value = "127.0.0.1" } } } }
            };

            Assert.True((bool)Route("settings/applyprofile", new { profile, scheme = new ProfileSchemeStore().Scheme })["success"]);

            var mail = clsTaltetraSettings.Load(Path.Combine(DataFolder, clsTaltetraSettings.SettingsFileName)).EmailsServerSettings;
            Assert.Equal((587, true, "127.0.0.1", ""), (mail.Port, mail.UseSSLEncryption, mail.ServerAddress, mail.MailFrom));
            Assert.Equal(587, _server.ApplicationData.TaltetraSettings.EmailsServerSettings.Port);
        }

        [Fact]
        public void TheConsolesGroupAndPolicyCachesFillFromTheServer()
        {
            _server.ApplicationData.Policies.Add(new clsPolicy { PolicyName = "<Year 7 Allow List>" });
            _server.ApplicationData.Policies.Add(new clsPolicy { PolicyName = "Printing" });
            var consoleData = new clsApplicationData(_temp);

            new GroupsCache(_console.SendMessageToServer, consoleData).UpdateCache().Wait();
            new PolicyCache(_console.SendMessageToServer, consoleData).UpdateCache().Wait();

            Assert.Equal(new[] { "Year 7", "Detention", "Screens Locked", "Screens Locked (COMPUTER)", "Internet Banned", "Internet Banned (COMPUTER)" }, consoleData.GroupsList);
            Assert.Equal(new[] { "g-1", "g-2", "SCREENSLOCKED", "SCREENSLOCKEDCOMPUTER", "INTERNETBANNED", "INTERNETBANNEDCOMPUTER" }, consoleData.Groups.CopyOfGroupList.Select(g => g.GroupNameAndType.GroupGUID));
            Assert.Equal("amy", consoleData.Groups.GroupFromGuid("g-1").GroupMembers.Single().MemberName);
            Assert.Equal(new[] { "<Year 7 Allow List>", "Printing" }, consoleData.PolicyList);
        }

        [Fact]
        public void TheInsightPage_ReadsTheBrokerClientsStatusAndSavesItsCertificateForTheServer()
        {
            var status = new InsightConfiguration(_console, Path.Combine(_temp, "config.json")).GetDataBrokerClientStatus();
            Assert.Equal(("NotStarted", "Connection not started", false), (status.Status, status.Message, status.IsConnected));

            _console.SendMessageToServer("SAVE_DATABROKERCLIENT_CREDENTIALS\u0002" + Path.Combine(DataFolder, "broker.pfx") + "\u0001secret");

            var saved = new ClientCertificateInfoImporter(Path.Combine(DataFolder, InsightReporting.CertificateInfoFileName)).ReadFromFile();
            Assert.Equal((Path.Combine(DataFolder, "broker.pfx"), "secret"), (saved.CertificateName, saved.Password));
        }
    
        [Fact]
        public void ManageRoutes_AddAClientToAGroupOrABuiltInGroup_MessageItAndOpenAUrlOnIt()
        {
            var amy = new Workstation();
            _server.Clients.Add(amy);
            try
            {
                var clients = new[] { new { id = amy.ID } };
                Assert.True((bool)Route("manage/addtogroup", new { groupname = "Detention", clients, timeoutMins = -1, reason = "late" })["success"], "add");
                Assert.Equal("amy", new clsGroups(Path.Combine(DataFolder, clsGroups.GroupsFileName)).GroupFromGuid("g-2").GroupMembers.Single().MemberName);
                Assert.Contains(_console.Received, m => m.Item1 == "ADDGROUPMEMBERS" && m.Item2.StartsWith("Detention\u0001"));

                Assert.True((bool)Route("manage/removefromgroup", new { groupname = "Detention", clients })["success"], "remove");
                Assert.Empty(_server.ApplicationData.Groups.GroupFromGuid("g-2").GroupMembers);

                Assert.True((bool)Route("manage/openurl", new { browser = "Default", url = "http://127.0.0.1/", clients })["success"], "open");
                Assert.Equal(Tuple.Create("OPENFILE", "http://127.0.0.1/\b"), amy.Received.Single(m => m.Item1 == "OPENFILE"));

                Assert.True((bool)Route("manage/lockscreen", new { clients, timeoutMins = 5, reason = "focus" })["success"], "lock");
                Assert.True((bool)Route("manage/disable-internet", new { clients, timeoutMins = 5, reason = "focus" })["success"], "internet");
                Assert.Contains(amy.Received, m => m.Item1 == "ADDGROUPMEMBERS" && m.Item2.StartsWith("Screens Locked\u0001"));
                foreach (var builtIn in new[] { BuiltInGroups.LockComputers, BuiltInGroups.DisabledInternet })
                    Assert.Equal("amy", _server.ApplicationData.Groups.GroupFromGuid(clsBuiltInGroupGUIDS.GetBuiltInGroupGuid(builtIn)).GroupMembers.Single().MemberName);

                Assert.True((bool)Route("manage/sendmessage", new { clients, font = "", sender = "Mr Jones", message = "Homework" })["success"], "message");
                Assert.True(SpinWait.SpinUntil(() => amy.Received.Any(m => m.Item1 == "SENDMESSAGE" && m.Item2.StartsWith("{\\rtf1") && m.Item2.Contains("Homework")), 20000), "no SENDMESSAGE");
            }
            finally
            {
                _server.Clients.Remove(amy);
            }
        }
    }
}
