using System;
using System.Collections.Generic;
using System.DirectoryServices;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Net;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Forms;
using ApplicationDataDLL;
using CyviVik;
using DevComponents.DotNetBar;
using DevComponents.DotNetBar.Controls;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Product.Tests.ServerCore;
using Server;
using ServerApp;
using ServerApp.Clever;
using ServerApp.Clever.Controllers;
using ServerApp.Clever.Settings;
using Xunit;
using Message = ServerApp.Message;

namespace Product.Tests.ServerApp
{
    // The option pages against the server core started in this process (one server per process: with the ServerCore tests).
    // No licence file: the server is unlicensed, and the licence server in config.json is a closed port on 127.0.0.1.
    [Collection("ServerCore")]
    public class ServerAppInProcessTests : IDisposable
    {
        // The host's adapter: each message goes to the server's dispatch as this console's message; the reply is the
        // server's answer to this console under the message's command ("" where the server gives none); every message
        // the server sends to this console is kept in Received.
        internal class InProcessAdapter : IServerAppAdapter, IClient
        {
            readonly ServerMessageHandler _server;
            string _command, _answer;
            public DialogResult DialogAnswer = DialogResult.Yes;
            public readonly System.Collections.Concurrent.ConcurrentQueue<Tuple<string, string>> Received = new System.Collections.Concurrent.ConcurrentQueue<Tuple<string, string>>();
            public InProcessAdapter(ServerMessageHandler server) { _server = server; }

            public clsTaltetraSettings TaltetraSettings { get; } = new clsTaltetraSettings();
            public string GetPhrase(string phrase, params string[] values) => string.Format(phrase, values);
            public string SendMessageToServer(string message)
            {
                lock (this)
                {
                    (_command, _answer) = (Message.ExtractCommand(message), "");
                    _server.HandleReceivedData(message, ID);
                    return _answer;
                }
            }
            public string SendMessageToServer(Message message) => SendMessageToServer(message.MessageToSend);
            public Task<string> SendMessageToServerAsync(Message message) => Task.FromResult(SendMessageToServer(message));
            public DialogResult ShowMessageDialog(string text, string caption, MessageBoxButtons buttons, MessageBoxIcon icon) => DialogAnswer;
            public void SendMessageToClient(string messageName, string message)
            {
                if (messageName == _command) _answer = message;
                Received.Enqueue(Tuple.Create(messageName, message));
            }

            static int _lastId = 9000;
            public int ID { get; } = Interlocked.Increment(ref _lastId);
            public string ComputerName => "CONSOLE";
            public string UserName => "admin";
            public string UserFullName => "";
            public int SessionID => 1;
            public StatusType Status => StatusType.Online;
            public ClientType TypeOfClient => ClientType.Staff;
            public OperatingSystemType OperatingSystem => OperatingSystemType.Windows;
            public string ClientVersionAsString => "1.0";
            public DateTime LastCommunicatedAtUtc => DateTime.UtcNow;
        }

        static readonly string BaseDirectory = ServerCoreFiles.BaseDirectory, DataFolder = ServerCoreFiles.DataFolder;
        static readonly string History = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Taltetra", "GarneRo", "Server", "cleverimporthistory.txt");
        readonly ServerCoreFiles _files = new ServerCoreFiles("SettingsV2.xml", "Groups.xml", "Licence.xml", "cleverconfiguration.dat", "importconfiguration.json", "CSVImport/students.csv", "CSVImport/teachers.csv", History);
        readonly TaltetraServer _server = TaltetraServerInstance.TaltetraServer;
        readonly InProcessAdapter _console;
        readonly ButtonX _apply = new ButtonX(), _import = new ButtonX();

        public ServerAppInProcessTests()
        {
            _files.DeleteAll();
            Directory.CreateDirectory(Path.GetDirectoryName(History)); // the server's folder for the import history, as installed
            File.WriteAllText(ServerCoreFiles.ConfigFile, new JObject
            {
                ["licence_server"] = new JObject { ["Url"] = "http://127.0.0.1:" + ServerCoreFiles.ClosedPort() },
                ["client_listener"] = new JObject { ["Port"] = 0 }
            }.ToString());
            _server.StartNow("ServerApp", null);
            _console = new InProcessAdapter(_server.MessageHandler);
            _server.Clients.Add(_console);
        }

        public void Dispose()
        {
            _server.Clients.Remove(_console);
            _server.StopNow();
            _files.Dispose();
        }

        // ---- the host's part of the Clever/SIS page: it loads the page's configuration from the server and applies it back ----

        string Ask(string command, params string[] parameters) => _console.SendMessageToServer(new Message(command, parameters));

        SisConfiguration Load() => JsonConvert.DeserializeObject<SisConfiguration>(Ask("CLEVER_RETRIEVE_ALL_CONFIGURATION"));

        void Apply(SisConfiguration config)
        {
            Assert.Equal("OK", Ask("CLEVER_SAVE_ALL_CONFIGURATION", JsonConvert.SerializeObject(config)));
            Assert.Equal("OK", Ask("SAVE_SIS_IMPORT_SOURCE_CONFIGURATION", config.ImportSource.Option.ToString()));
        }

        void CsvFiles()
        {
            Directory.CreateDirectory(Path.Combine(DataFolder, "CSVImport"));
            File.WriteAllText(Path.Combine(DataFolder, "CSVImport", "students.csv"), "Username,Class\namy,Maths\nbob,Maths\n");
            File.WriteAllText(Path.Combine(DataFolder, "CSVImport", "teachers.csv"), "Username,Class\n\nmrs.t,Maths\n");
            Assert.Equal("OK", Ask("SAVE_SIS_IMPORT_SOURCE_CONFIGURATION", "Csv"));
        }

        IEnumerable<string> GroupNames() => _server.ApplicationData.Groups.CopyOfGroupList.Select(g => g.GroupNameAndType.GroupName);

        [Fact]
        public void AdminUsers_TheAddedUserIsTheServersAdminUser()
        {
            _console.TaltetraSettings.ConsoleAccessRights.AddAccessRight(new clsAccessRight2 { EntityName = "bob" });
            var combo = new ComboBox();
            var add = new ButtonX();
            var config = Load();
            new AdminUsersController(_apply, combo, new ListViewEx(), add, new ButtonX(), new LabelX(), _import,
                () => _console.TaltetraSettings.ConsoleAccessRights.CopyOfConsoleAccessRightsList.GetEntityNamesForAllUsers(), new Bitmap(1, 1), _console).Initialise(config);

            combo.SelectedIndex = 0;
            add.PerformClick();
            Apply(config);

            Assert.Equal(new[] { "bob" }, JsonConvert.DeserializeObject<string[]>(Ask("CLEVER_RETRIEVE_ADMIN_USERS")));
        }

        [Fact]
        public void ImportSchedule_TheServerKeepsTheScheduledTime()
        {
            var check = new CheckBoxX();
            var time = new DateTimePicker();
            var config = Load();
            new ImportScheduleController(_apply, check, time, new LabelX(), _import, _console).Initialise(config);
            var at = DateTime.Now.AddHours(12);

            check.Checked = true;
            time.Value = at;
            Apply(config);

            Assert.Equal("True\u0001" + at.ToString("HH:mm"), Ask("CLEVER_RETRIEVE_IMPORT_SCHEDULE"));
        }

        [Fact]
        public void Import_FromCsv_CreatesTheGroupsAndShowsTheServersStatus()
        {
            CsvFiles();
            var status = new LabelX();
            var time = new LabelX();
            var controller = new ImportController(_import, status, time, _console);
            controller.Initialise(Load());
            Assert.Equal("Unknown", status.Text);

            controller.PerformImport().Wait();

            Assert.Contains("Maths", GroupNames().Single(n => n.Contains("Maths")));
            Assert.Contains(clsTaltetraSettings.Load(Path.Combine(DataFolder, clsTaltetraSettings.SettingsFileName)).ConsoleAccessRights.CopyOfConsoleAccessRightsList, r => r.EntityName == "mrs.t");
            Assert.Equal(Ask("CLEVER_GET_LAST_IMPORT_STATUS"), status.Text);
            Assert.StartsWith("OK", status.Text);
            Assert.Equal(DateTime.Parse(Ask("CLEVER_GET_LAST_IMPORT_TIME")).ToString("dd/MM/yy   HH:mm:ss"), time.Text);
        }

        [Fact]
        public void Import_FromCleverWithoutALicence_ShowsTheError()
        {
            var status = new LabelX();
            var config = Load();
            config.DistrictId = "d1";
            config.SchoolIds = new List<string> { "s1" };
            Apply(config);
            var controller = new ImportController(_import, status, new LabelX(), _console);
            controller.Initialise(config);

            controller.PerformImport().Wait();

            Assert.Equal("ERROR: Error importing SIS sections", status.Text);
            Assert.True(_import.Enabled);
        }

        [Fact]
        public void DeleteAll_RemovesTheImportedGroupsFromTheServer()
        {
            CsvFiles();
            Ask("CLEVER_IMPORT_GROUPS");
            Assert.Contains(GroupNames(), n => n.Contains("Maths"));
            var remove = new ButtonX();
            var config = Load();
            new DeleteAllController(_apply, remove, new TextBoxX(), new TextBoxX(), new ListViewEx(), new CheckBoxX(), new DateTimePicker(), _import, _console)
                .Initialise(config);

            remove.PerformClick();

            Assert.DoesNotContain(GroupNames(), n => n.Contains("Maths"));
        }

        [Fact]
        public void AccessRights_TheServersTeacherTemplateFollowsTheBoxes()
        {
            var boxes = Enumerable.Range(0, 8).Select(i => new CheckBoxX()).ToArray();
            var config = Load();
            new AccessRightsController(_apply, boxes[0], boxes[1], boxes[2], boxes[3], boxes[4], boxes[5], boxes[6], boxes[7], new GroupBox(), _import, _console)
                .Initialise(config);

            boxes[7].Checked = !boxes[7].Checked;
            Apply(config);

            var saved = JsonConvert.DeserializeObject<SisAccessRightsSettings>(Ask("CLEVER_RETRIEVE_ACCESS_RIGHTS"));
            Assert.Equal(boxes[7].Checked, saved.FineGrainedSettings.CanDeleteGroup);
        }

        [Fact]
        public void CleverIds_WithoutALicence_TheServerCannotNameTheDistrict()
        {
            var add = new ButtonX();
            var district = new LabelX();
            var schoolId = new TextBoxX();
            var districtId = new TextBoxX();
            var config = Load();
            new CleverIdsController(_apply, add, new ButtonX(), district, new LabelX(), schoolId, districtId, new ListViewEx(), _import,
                new CheckBoxX(), new DateTimePicker(), _console, new CleverIntegration(_console)).Initialise(config, new RetrieveInfo());

            districtId.Text = "d1";
            schoolId.Text = "s1";
            add.PerformClick();

            Assert.Equal("Failed to get district name", district.Text);
            Assert.Empty(config.SchoolIds);
        }

        [Fact]
        public void ImportSource_ChoosingCsv_IsTheServersImportSource()
        {
            var dropdown = new ComboBox();
            var label = new LabelX();
            var config = Load();
            var controller = new ImportSourceController(_apply, dropdown, label, new LabelX(), new LabelX(), new ButtonX(), new ButtonX(), new TextBoxX(),
                new TextBoxX(), new ListViewEx(), new CheckBoxX(), _import, _console);
            controller.Initialise(config, new RetrieveInfo());

            dropdown.SelectedIndex = 1;
            controller.OnImportSourceChanged(dropdown, EventArgs.Empty);
            Apply(config);

            Assert.Equal("Csv", Ask("SIS_IMPORT_SOURCE_CONFIGURATION"));
            Assert.Equal(Path.Combine(DataFolder, "CSVImport", "students.csv") + "\n" + Path.Combine(DataFolder, "CSVImport", "teachers.csv"), label.Text);
        }

        [Fact]
        public void UsernameMapping_ChoosingEmail_IsTheServersPreference()
        {
            var dropdown = new ComboBox();
            var config = Load();
            var controller = new UsernameMappingController(_apply, dropdown, _import, _console);
            controller.Initialise(config);

            dropdown.SelectedIndex = 1;
            controller.OnUsernameMappingChanged(dropdown, EventArgs.Empty);
            Apply(config);

            Assert.Equal(CleverUsernamePreference.PreferEmail, Enum.Parse(typeof(CleverUsernamePreference), Ask("CLEVER_RETRIEVE_USERNAME_MAPPING_PREFERENCE")));
        }

        // ---- Active Directory, cloud, Insight ----

        clsTaltetraSettings SavedSettings() => clsTaltetraSettings.Load(Path.Combine(DataFolder, clsTaltetraSettings.SettingsFileName));

        [Fact]
        public void ActiveDirectory_SaveSettings_AreTheServersSavedSettings()
        {
            var useAdvanced = new CheckBoxX();
            var connection = new TextBoxX();
            var boxes = new[] { "Anonymous", "Delegation", "Encryption / Secure Sockets Layer", "Fast Bind", "Readonly Server", "Sealing", "Secure", "Server Bind", "Signing" }
                .Select(n => new AuthFlagWithName(n, new CheckBoxX())).ToList();
            var controller = new ActiveDirectoryController(_console, useAdvanced, new GroupBox(), new LabelX(), connection, new LabelX(), boxes, new ButtonX(),
                new CheckBoxX(), new CheckBoxX(), new TextBoxX(), new LabelX(), () => _console.TaltetraSettings);
            controller.Initialise();

            useAdvanced.Checked = true;
            connection.Text = "LDAP://dc.school.example/DC=school,DC=example";
            boxes.Where(b => b.Name == "Secure" || b.Name == "Signing").ToList().ForEach(b => b.Box.Checked = true);
            controller.SaveSettings();

            foreach (var settings in new[] { _server.ApplicationData.TaltetraSettings, SavedSettings() })
                Assert.Equal(("LDAP://dc.school.example/DC=school,DC=example", AuthenticationTypes.Secure | AuthenticationTypes.Signing),
                    (settings.AdvancedActiveDirectorySettings.ConnectionString, settings.AdvancedActiveDirectorySettings.AuthenticationType));
        }

        [Fact]
        public void Cloud_Apply_IsTheServersConsoleAccessRightsDomain()
        {
            var domain = new TextBoxX();
            var apply = new ButtonX();
            new CloudConfigController(_console, domain, new LabelX(), apply);

            domain.Text = "@school.example";
            apply.PerformClick();

            Assert.Equal("@school.example", _server.ApplicationData.TaltetraSettings.CloudConfiguration.ConsoleAccessRightsDomain);
            Assert.Equal("@school.example", SavedSettings().CloudConfiguration.ConsoleAccessRightsDomain);
        }

        [Fact]
        public void Insight_WithoutALicence_IsNotLicensed()
        {
            Assert.False(new InsightConfiguration(_console, Path.Combine(BaseDirectory, "config.json")).GetIsInsightLicensed());
        }
    }
}
