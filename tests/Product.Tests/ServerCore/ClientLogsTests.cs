using System;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading;
using ApplicationDataDLL;
using CyviVik;
using Definitions;
using DorsaTra.DataAccess;
using DorsaTra.DataAccess.DTO;
using DorsaTra.DataAccess.DTO.QueryResults;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using PolicyEngine;
using Product.Tests.Server;
using Xunit;

namespace Product.Tests.ServerCore
{
    // The clients' logs as 050 forwards them from a ChromeOS client, through the server core's dispatch, with the log
    // warehouse running (LogFileLocation) and the mail server settings saved.
    [Collection("ServerCore")]
    public class ClientLogsTests : IDisposable
    {
        private static readonly string DataFolder = ServerCoreFiles.DataFolder;
        private readonly ServerCoreFiles _files = new ServerCoreFiles("SettingsV2.xml", "Groups.xml", "Policies.xml", "ManagedPolicies.xml",
            Path.Combine(ServerCoreFiles.BaseDirectory, "emailpostingperiodsecs.txt"));
        private readonly string _logs = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "clientlogs-" + Guid.NewGuid().ToString("N"))).FullName;
        private readonly BackgroundServiceTests.SmtpListener _smtp = new BackgroundServiceTests.SmtpListener();
        private readonly TaltetraServer _server = TaltetraServerInstance.TaltetraServer;
        private readonly TestClient _chromebook = new TestClient { ID = 9201, ComputerName = "CHROMEBOOK1", UserName = "pupil" };

        public ClientLogsTests()
        {
            _files.DeleteAll();
            Directory.CreateDirectory(DataFolder);
            var settings = new clsTaltetraSettings { LogFileLocation = _logs };
            settings.EmailsServerSettings = new clsEmailSettings { ServerAddress = "127.0.0.1", Port = _smtp.Port, MailFrom = "server@school.example" };
            settings.Save(Path.Combine(DataFolder, clsTaltetraSettings.SettingsFileName));
            // the capture's term is in the managed policy "Gambling"; the group's actions mail for it and for every policy
            var policy = new ManagedPolicy(Guid.NewGuid(), "Gambling", 1, DateTime.UtcNow, new byte[8],
                new[] { new Item(Guid.NewGuid(), new[] { new EncryptedString("casino", false) }, "desc", "author", CaptureSeverity.Severe, new PolicyEngine.Action[0], TermType.Encrypted) });
            File.WriteAllText(Path.Combine(DataFolder, clsApplicationData.ManagedPoliciesFileName), new ManagedPolicies(new[] { policy }).ToXmlString(Encoding.UTF8));
            var actions = new GroupActions("Year 7")
            {
                ActionablePolicies = new[] { new ActionablePolicy("Gambling", policy.Uuid) { Actions = new[] { new PolicyAction("email", "Severe") { ActionParameters = "head@school.example" } } } },
                ActionsForAllPolicies = new[] { new PolicyAction("email", "Severe") { ActionParameters = "it@school.example" } }
            };
            var policies = new clsPolicies(Path.Combine(DataFolder, clsPolicies.PoliciesFileName));
            policies.Add(new clsPolicy { PolicyName = "Alerts", SettingsList = { new clsSettingListItem { SettingType = GroupSettingType.PerformGroupActionsForPolicy, SettingParamaters = JsonConvert.SerializeObject(actions) } } });
            policies.SaveChanges();
            var groups = new clsGroups(Path.Combine(DataFolder, clsGroups.GroupsFileName));
            groups.Add(new clsGroup { GroupNameAndType = { GroupGUID = "g-7", GroupName = "Year 7", GroupType = GroupType.UserGroup },
                GroupMembers = { new clsGroup.clsGroupMember { MemberName = "pupil", MemberFilterType = FilterType.Username } },
                GroupPolicies = { new clsGroupPolicy { PolicyName = "Alerts", PolicyStatus = PolicyState.Enabled } } });
            groups.SaveChanges();
            File.WriteAllText(Path.Combine(ServerCoreFiles.BaseDirectory, "emailpostingperiodsecs.txt"), "1");
            File.WriteAllText(ServerCoreFiles.ConfigFile, new JObject { ["client_listener"] = new JObject { ["Port"] = 0 } }.ToString());
            _server.StartNow("AlroRia", null);
            _server.Clients.Add(_chromebook);
        }

        public void Dispose()
        {
            _server.Clients.Remove(_chromebook);
            _server.StopNow();
            WarehouseLogs.WHLLayer.Shutdown();
            _smtp.Dispose();
            _files.Dispose();
            Directory.Delete(_logs, true);
        }

        // the warehouse writes the logs it was given every 30 seconds
        private static void WaitFor(Func<bool> condition) => CloudClients.DataBrokerClientTests.WaitFor(condition, 45);

        [Fact]
        public void ACaptureAndAWebsiteAreKeptInTheWarehouseAndTheCapturesAlertIsMailed()
        {
            _server.MessageHandler.HandleReceivedData("CAPTURE\u0002Severe\bcasino\bhttp://games.example/\bGames", _chromebook.ID);
            _server.MessageHandler.HandleReceivedData("CAPTURE\u0002Severe\bcasino\bhttp://games.example/2\bGames", _chromebook.ID);
            _server.MessageHandler.HandleReceivedData("LOGWEBSITE\u0002http://example.org/\bExample", _chromebook.ID);

            var query = new LogViewerQuery { DateStart = DateTime.Today, DateEnd = DateTime.Today, User = "pupil" };
            var warehouse = new iLogQueryHighLevelAPI();
            WaitFor(() => warehouse.GetWebsiteLogs(query, 10).Result.Any() && warehouse.GetViolationLogsData(query, 10).Result.Any());
            var website = (WebsiteResult)warehouse.GetWebsiteLogs(query, 10).Result.Single();
            Assert.Equal(new[] { "http://example.org/", "CHROMEBOOK1" }, new[] { website.URL, website.Computer });
            var capture = (ViolationResult)warehouse.GetViolationLogsData(query, 10).Result.Single();
            Assert.Equal("casino", capture.Reason);
            Assert.Equal((int)SeverityLevel.Severe, capture.Severity);

            WaitFor(() => { lock (_smtp.Messages) return _smtp.Messages.Count == 2; });
            Assert.All(new[] { "head@school.example", "it@school.example" }, to =>
                Assert.Contains(_smtp.Messages, m => m.Contains("<" + to + ">") && m.Contains("Subject: casino") && m.Contains("ViolationPolicyName=Gambling")));
        }
    }
}
