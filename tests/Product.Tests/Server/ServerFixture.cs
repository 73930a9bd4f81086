using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using ApplicationDataDLL;
using ConnectionServiceClient;
using Definitions;
using Newtonsoft.Json.Linq;
using Server;
using Server.Controllers;
using Server.Services;

namespace Product.Tests.Server
{
    // Test double of the server core's connected clients (the core keeps them; 042 only reads them).
    public class TestClient : IClient
    {
        public int ID { get; set; }
        public string ComputerName { get; set; }
        public string UserName { get; set; }
        public string UserFullName { get; set; }
        public int SessionID { get; set; }
        public StatusType Status { get; set; } = StatusType.StatusOK;
        public ClientType TypeOfClient { get; set; } = ClientType.Student;
        public OperatingSystemType OperatingSystem { get; set; } = OperatingSystemType.Windows;
        public string ClientVersionAsString { get; set; } = "9.1";
        public DateTime LastCommunicatedAtUtc { get; set; } = DateTime.UtcNow;
        public List<string> Sent { get; } = new List<string>();
        public Action<string, string> OnSend = (name, message) => { };
        public void SendMessageToClient(string messageName, string message)
        {
            Sent.Add(messageName + "|" + message);
            OnSend(messageName, message);
        }
    }

    public class TestClients : IClients, IClientsInGroupsProvider
    {
        public List<TestClient> All { get; } = new List<TestClient>();
        public Func<clsGroup, IEnumerable<TestClient>> Members = g => Enumerable.Empty<TestClient>();
        public IClient GetClientById(int clientId) => All.FirstOrDefault(c => c.ID == clientId);
        public IEnumerable<IClient> GetClients() => All;
        public int GetConnectedClientsCount() => All.Count(c => c.Status != StatusType.Unknown);
        public bool IsClientOnSpecifiedOS(int clientID, OperatingSystemType requestedOS) => All.Any(c => c.ID == clientID && c.OperatingSystem == requestedOS);
        public IEnumerable<IClient> GroupClients(clsGroup group) => group == null ? Enumerable.Empty<IClient>() : Members(group);
        public IEnumerable<clsGroup> ClientGroups(IClient client) => throw new NotSupportedException();
        public IEnumerable<clsGroup> ClientGroups(int clientId) => throw new NotSupportedException();
        public IEnumerable<IClient> GroupClientsWhere(Func<clsGroup, bool> predicate) => throw new NotSupportedException();
    }

    public class TestMessageHandler : IMessageHandler
    {
        public List<MessageParams> Console { get; } = new List<MessageParams>();
        public Dictionary<string, Action<MessageParams>> Handlers { get; } = new Dictionary<string, Action<MessageParams>>();
        public void RegisterClientMessageHandler(string command, ClientAuthLevel clientAuthLevel, Action<string[], string> handler) => Handlers[command] = p => handler(p.ThisCommandArgs, p.TheData);
        public void RegisterClientMessageHandler(string command, ClientAuthLevel clientAuthLevel, Action<MessageParams> handler) => Handlers[command] = handler;
        public void ExecuteConsoleMessage(MessageParams messageParams) => Console.Add(messageParams);
        public void HandleReceivedData(string pDataForServer, int pClientSocketId = -1, int pConfirmationID = -1) { }
        public List<string> Notified { get; } = new List<string>();
        public void NotifyAllClients(string command, string data) => Notified.Add(command + "|" + data);
        public event EventHandler OnAnnounce { add { } remove { } }
    }

    // The server's application data with one group "Class 7A" (amy on PC1), a teacher with full console access
    // and a pupil with none, and the access rights service as the server joins them.
    public class ServerFixture : IDisposable
    {
        /// <summary>A lesson expirer that never runs, for the controllers that take one.</summary>
        public class NoExpiry : ILessonExpirer
        {
            public void StartThread() { }
            public void StopThread() { }
            public void TestExpiryNow() { }
        }

        public const string GroupGuid = "G1";
        public readonly string Folder = Path.Combine(Path.GetTempPath(), "server-" + Guid.NewGuid().ToString("N"));
        public readonly clsApplicationData Data;
        public readonly TestClients Clients = new TestClients();
        public readonly TestClient Amy = new TestClient { ID = 1, ComputerName = "PC1", UserName = "amy", UserFullName = "Amy Pond" };
        public readonly AccessRightsService Access;

        public ServerFixture()
        {
            Data = new clsApplicationData(Folder);
            Data.Groups.Add(new clsGroup(Data)
            {
                GroupNameAndType = new clsGroup.clsGroupNameAndType { GroupGUID = GroupGuid, GroupName = "Class 7A", GroupType = GroupType.UserGroup },
                GroupMembers = new List<clsGroup.clsGroupMember> { new clsGroup.clsGroupMember { MemberName = "amy", MemberFilterType = FilterType.ftUSER } },
                GroupPolicies = DefaultPolicies.Names("Class 7A").Select(p => new clsGroupPolicy { PolicyName = p, PolicyStatus = PolicyState.Enabled }).ToList(),
            });
            foreach (var name in DefaultPolicies.Names("Class 7A"))
                Data.Policies.Add(new clsPolicy { PolicyName = name });
            Clients.All.Add(Amy);
            Clients.Members = g => g.GroupMembers.SelectMany(m => Clients.All.Where(c => c.UserName == m.MemberName));
            var data = Data;
            Rights.AddAccessRight(new clsAccessRight2(ref data, true) { EntityName = "teacher", FullAccess = true, CanUseAllowList = true, CanUseBlockList = true });
            Rights.AddAccessRight(new clsAccessRight2 { EntityName = "pupil" });
            Access = new AccessRightsService(Rights, Data.Groups, Data.TaltetraSettings, Clients);
        }

        public clsConsoleAccessRights Rights => Data.TaltetraSettings.ConsoleAccessRights;

        // Binds the controller's routes as the connection service client does and calls one of them.
        public JObject Call(object controller, string route, string user, object data = null)
        {
            var binding = new RouteBuilder(new RequestContextBuilder(new ConsoleUserSearch(Rights, Data.TaltetraSettings)))
                .BuildAllRoutes(controller).Single(r => r.RouteName == route);
            return binding.Function(new JObject { ["headers"] = new JObject { ["user"] = user }, ["data"] = JObject.FromObject(data ?? new { }) });
        }

        public void Dispose()
        {
            if (Directory.Exists(Folder))
                Directory.Delete(Folder, true);
        }
    }
}
