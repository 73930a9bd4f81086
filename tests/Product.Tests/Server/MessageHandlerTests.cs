using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using ApplicationDataDLL;
using Definitions;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Server;
using Server.CleverService;
using Server.Services;
using ServerApp.Clever;
using Xunit;

namespace Product.Tests.Server
{
    public class MessageHandlerTests : IDisposable
    {
        private readonly ServerFixture _fixture = new ServerFixture();

        public void Dispose() => _fixture.Dispose();

        [Fact]
        public void ApplicationData_GroupsAndPolicyHashes_FollowTheData()
        {
            var handlers = new ApplicationDataMessageHandler(_fixture.Data).GetMessageHandlers();
            var groupsHash = handlers["GET_GROUPS_HASH"]("");
            var policyHash = handlers["GET_POLICY_HASH"]("");

            Assert.Equal(_fixture.Data.Groups.GroupsMD5Hash, groupsHash);
            Assert.Equal(_fixture.Data.Policies.PoliciesMD5Hash, policyHash);
            _fixture.Data.Policies.Add(new clsPolicy { PolicyName = "Exams" });
            Assert.NotEqual(policyHash, handlers["GET_POLICY_HASH"](""));
            Assert.Equal(groupsHash, handlers["GET_GROUPS_HASH"](""));
        }

        [Fact]
        public void Commands_NameTheOpenWindowsMessagesAndWhetherTheyAskOrAnswer()
        {
            Assert.Equal(MessageType.Response, RequestResponseDeterminator.GetMessageType(Commands.GetCommandNameFromCommand("MYOPENWINDOWS")));
            Assert.Equal(MessageType.Request, RequestResponseDeterminator.GetMessageType(Commands.GetCommandNameFromCommand("SENDOPENWINDOWS")));
            Assert.Equal(MessageType.Unknown, RequestResponseDeterminator.GetMessageType(Commands.GetCommandNameFromCommand("SENDSESSIONHISTORY")));
            Assert.Equal(CommandName.Unknown, Commands.GetCommandNameFromCommand("myopenwindows"));
        }

        [Fact]
        public void InformationService_AsksTheWindowsClients_AndAnswersOnceAllActiveClientsReplied()
        {
            var toAll = new List<string>();
            var sent = new List<Tuple<int, string, string>>();
            var service = new InformationService(() => new[] { new ClientKey(5, 1), new ClientKey(6, 1) },
                (command, osFilter) => { if (osFilter(OperatingSystemType.Windows) && !osFilter(OperatingSystemType.Chrome)) toAll.Add(command); },
                (id, command, data) => sent.Add(Tuple.Create(id, command, data)), () => null);

            service.MessageHandlers["INFO_GET"].Handler(new ClientKey(9, 0), "");
            service.MessageHandlers["INFO_GET_RESPONSE"].Handler(new ClientKey(5, 1), "{\"os\":\"Windows 10\"}");
            service.MessageHandlers["INFO_GET_RESPONSE"].Handler(new ClientKey(7, 1), "{\"os\":\"stranger\"}");
            Assert.Empty(sent);
            service.MessageHandlers["INFO_GET_RESPONSE"].Handler(new ClientKey(6, 1), "{\"os\":\"Windows 11\"}");

            Assert.Equal(new[] { "INFO_GET" }, toAll);
            var answer = Assert.Single(sent);
            Assert.Equal(9, answer.Item1);
            Assert.Equal("INFO_GET_RESPONSE", answer.Item2);
            var infos = (JArray)JObject.Parse(answer.Item3)["clientInformation"];
            Assert.Equal(new[] { -1, 5, 6 }, infos.Select(i => (int)i["clientId"]).OrderBy(i => i));
            Assert.Equal("-1", (string)infos.Single(i => (int)i["clientId"] == -1)["captureCount"]);
            Assert.Equal("Windows 11", (string)infos.Single(i => (int)i["clientId"] == 6)["os"]);
        }

        [Fact]
        public void SisImport_SourceIsCleverUntilCsvIsSaved()
        {
            var path = Path.Combine(Directory.CreateDirectory(_fixture.Folder).FullName, "sisimport.json");
            var handlers = new SisImportService(path).GetMessageHandlers();

            Assert.Equal("Clever", handlers["SIS_IMPORT_SOURCE_CONFIGURATION"](""));
            Assert.Equal("OK", handlers["SAVE_SIS_IMPORT_SOURCE_CONFIGURATION"]("Csv"));
            Assert.Equal("Csv", handlers["SIS_IMPORT_SOURCE_CONFIGURATION"](""));
            Assert.True(File.Exists(path));
        }

        private CleverService NewCleverService(Dictionary<string, string> files, SisImportService import)
        {
            var injector = new GroupsInjector((groups, a, b) => { }, rights => { }, (names, a) => { }, (g, m, a) => { }, (g, m, a) => { }, "clever");
            var persister = new CleverConfigurationPersister(
                (name, data, mode) => mode == ReadOrWrite.Read ? (files.TryGetValue(name, out var text) ? text : "") : files[name] = data,
                "cleverconfiguration.dat", import);
            return new CleverService(new CleverClientProvider(), persister, injector, null,
                () => _fixture.Data.Groups.CopyOfGroupList, () => _fixture.Rights.CopyOfConsoleAccessRightsList, import);
        }

        [Fact]
        public void CleverRouter_SavedConfigurationIsReadBack_AndKeptInTheEncryptedFile()
        {
            var files = new Dictionary<string, string>();
            var import = new SisImportService(Path.Combine(_fixture.Folder, "sisimport.json"));
            var handlers = new CleverMessageRouter(NewCleverService(files, import)).GetMessageHandlers();

            var config = JsonConvert.DeserializeObject<SisConfiguration>(handlers["CLEVER_RETRIEVE_ALL_CONFIGURATION"](""));
            config.DistrictId = "district-9";
            config.SchoolIds = new List<string> { "s1", "s2" };
            handlers["CLEVER_SAVE_ALL_CONFIGURATION"](JsonConvert.SerializeObject(config));

            var read = JsonConvert.DeserializeObject<SisConfiguration>(handlers["CLEVER_RETRIEVE_ALL_CONFIGURATION"](""));
            Assert.Equal("district-9", read.DistrictId);
            Assert.Equal(new[] { "s1", "s2" }, read.SchoolIds);
            Assert.Contains("district-9", files["cleverconfiguration.dat"]);
            Assert.Equal("district-9", handlers["CLEVER_RETRIEVE_DISTRICT_ID"](""));
        }
    }
}
