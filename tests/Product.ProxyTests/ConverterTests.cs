using System.Globalization;
using System.Text.Json;
using System.Xml.Linq;
using System.Xml.Serialization;
using WebsocketProxy.Comms.ChromeOSClient;
using WebsocketProxy.Comms.MessageConversion;
using WebsocketProxy.GPS;
using WebsocketProxy.GPS.Groups;
using WebsocketProxy.GPS.ManagedPolicies;
using WebsocketProxy.GPS.Policies;

namespace Product.ProxyTests;

public class ConverterTests
{
    private static readonly string[] Commands =
    [
        "PING1", "GROUPSOUTOFSYNC", "POLICIESOUTOFSYNC", "SETTINGSOUTOFSYNC", "MANAGEDPOLICIESOUTOFSYNC", "DESKTOPSEND", "SCREENSHOT",
        "SENDOPENWINDOWS", "STOPOPENWINDOWS", "MYOPENWINDOWS", "ADDGROUPMEMBERS", "REMOVEGROUPMEMBERS", "ADDPOLICYITEM", "REMOVEPOLICYITEM",
        "ADDGROUPPOLICY", "REMOVEGROUPPOLICY", "CREATEGROUP", "REMOVEGROUP", "TCS", "SCREENSHOTRECV", "AUPSIGNATURE", "OPENFILE", "CAPTURE",
        "LOGWEBSITE", "CLOSEWINDOWS", "BRINGTOFOCUS", "GETNAMEOVERRIDES", "GETNAMEOVERRIDESRESPONSE", "GETINFOFORCLIENT", "CLIENTINFO",
        "SENDMESSAGE", "DESKTOPVIEW", "LIVECHAT", "LIVECHATSTART", "LIVECHATMESSAGE", "LIVECHATEND", "ASKQUESTION", "STOPQUESTION",
        "ANSWERQUESTION", "PINGROUPQUERY", "PINGROUPJOIN", "PINGROUPJOINWITHAD", "PINGROUPJOINWITHUSERNAME", "PINGROUPLEAVEGROUP",
        "ENABLEPOLICYITEM", "DISABLEPOLICYITEM", "ENDBROADCAST", "PONG"
    ];

    private static readonly byte[] Salt = [1, 2, 3, 4, 5, 6, 7, 8];
    private static readonly Guid PolicyId = Guid.NewGuid();
    private static readonly Guid ItemId = Guid.NewGuid();

    private static string Xml<T>(T value)
    {
        using StringWriter writer = new();
        new XmlSerializer(typeof(T)).Serialize(writer, value);
        return writer.ToString();
    }

    private static string Body(string command) => command switch
    {
        "DESKTOPSEND" => "\u0004127.0.0.1,10.0.0.2\u00045900\u0004aa\u0004bb\u00040.5\u00040\u0004False\u0004False\u0004True\u0004False\u0004false\u0004true\u0004False\u0004False\u0004\u0004True\u0004teacher\u0004Thumbnails\u0004\u0004",
        "GROUPSOUTOFSYNC" => Xml(Groups()),
        "POLICIESOUTOFSYNC" => Xml(new clsPolicies { PolicyList = [new clsPolicy { PolicyName = "Block games", PolicyType = PolicyType.Block,
            AllowList = [new clsAllowListItem { ItemName = "school.org" }], ActionsList = [new clsActionListItem { ActionType = PolicyActionType.Mute_Sound }] }] }),
        "MANAGEDPOLICIESOUTOFSYNC" => ManagedPoliciesXml(),
        _ => "first\bsecond"
    };

    private static clsGroup[] Groups() =>
    [
        new clsGroup
        {
            GroupNameAndType = new cGroupNameAndType { GroupGUID = "g1", GroupName = "Year 7", GroupType = GroupType.UserGroup },
            GroupMembers = [new clsGroupMember { MemberName = "pupil", MemberFilterType = FilterType.Username, MemberRemoveAtTime = -1 }],
            GroupPolicies =
            [
                new clsGroupPolicy { PolicyName = "All week", PolicyStatus = PolicyState.Scheduled, PolicySchedules = [new clsGroupPolicySchedule { StartTime = 0, EndTime = 7 * 24 * 60 }] },
                new clsGroupPolicy { PolicyName = "Never", PolicyStatus = PolicyState.Scheduled, PolicySchedules = [] }
            ]
        }
    ];

    private static string ManagedPoliciesXml() =>
        new ManagedPolicies([new ManagedPolicy(PolicyId, "Safeguarding", 3, new DateTime(2026, 1, 2, 3, 4, 5, DateTimeKind.Utc), Salt,
            [new Item(ItemId, [new HashedString("badword", Salt)], "A bad word", "admin", CaptureSeverity.Severe,
                [new WebsocketProxy.GPS.ManagedPolicies.Action(ActionType.TakeScreenShot)], TermType.Hashed, Triggers.Word | Triggers.Url)])])
        .Serialise().ToString();

    [Fact]
    public void MessageConverter_EveryCommandConvertsBothWays()
    {
        MessageConverter converter = new();
        foreach (string command in Commands)
        {
            string toClient = converter.Convert(command, "7|" + command + "\u0001\u00019\u0002" + Body(command));
            string toServer = converter.Convert(command, JsonSerializer.Deserialize<Message>(toClient)!);
            string body = toServer.StartsWith(command + "\u0002") ? toServer[(command.Length + 1)..] : toServer;
            Assert.Equal(toClient, converter.Convert(command, "7|" + command + "\u0001\u00019\u0002" + body));
        }
        Assert.Throws<ArgumentException>(() => converter.Convert("NOSUCHCOMMAND", "NOSUCHCOMMAND\u0002"));
    }

    [Fact]
    public void DesktopSend_FieldsReachTheClient()
    {
        Message message = JsonSerializer.Deserialize<Message>(new MessageConverter().Convert("DESKTOPSEND", "DESKTOPSEND\u0001\u00019\u0002" + Body("DESKTOPSEND")))!;
        JsonElement payload = JsonDocument.Parse(message.Payload!).RootElement;
        Assert.Equal(9, payload.GetProperty("ConsoleId").GetInt32());
        Assert.Equal(2, payload.GetProperty("IPAddressList").GetArrayLength());
        Assert.Equal(5900, payload.GetProperty("Port").GetInt32());
        Assert.Equal("teacher", payload.GetProperty("UserName").GetString());
        Assert.True(payload.GetProperty("Thumbnails").GetBoolean());
    }

    [Fact]
    public void Gps_GroupsAndPoliciesReachTheClient()
    {
        MessageConverter converter = new();
        JsonElement groups = JsonDocument.Parse(JsonSerializer.Deserialize<Message>(converter.Convert("GROUPSOUTOFSYNC", "GROUPSOUTOFSYNC\u0002" + Body("GROUPSOUTOFSYNC")))!.Payload!).RootElement;
        Assert.Equal("Year 7", groups[0].GetProperty("GroupNameAndType").GetProperty("GroupName").GetString());
        Assert.Equal("pupil", groups[0].GetProperty("GroupMembers")[0].GetProperty("MemberName").GetString());
        Assert.Equal(PolicyState.Enabled, Groups()[0].GroupPolicies[0].CurrentPolicyStatus);
        Assert.Equal(PolicyState.Disabled, Groups()[0].GroupPolicies[1].CurrentPolicyStatus);

        JsonElement policies = JsonDocument.Parse(JsonSerializer.Deserialize<Message>(converter.Convert("POLICIESOUTOFSYNC", "POLICIESOUTOFSYNC\u0002" + Body("POLICIESOUTOFSYNC")))!.Payload!).RootElement;
        JsonElement policy = policies.GetProperty("PolicyList")[0];
        Assert.Equal("Block games", policy.GetProperty("PolicyName").GetString());
        Assert.Equal("school.org", policy.GetProperty("AllowList")[0].GetProperty("ItemName").GetString());
        Assert.Equal((int)PolicyActionType.Mute_Sound, policy.GetProperty("ActionsList")[0].GetProperty("ActionType").GetInt32());
    }

    [Fact]
    public void Gps_ManagedPoliciesWithOverlaysReachTheClient()
    {
        ManagedPolicies edited = ManagedPolicies.FromXmlString(ManagedPoliciesXml());
        edited.DisableItem(PolicyId.ToString(), ItemId.ToString());
        string overlays = new XElement("ManagedPoliciesOverlays", edited.Select(p => p.SerialiseOverlay())).ToString();

        ManagedPolicies received = ManagedPolicies.FromXmlString(ManagedPoliciesXml());
        received.DeserialiseOverlays(overlays);
        string body = received.Serialise().ToString();

        Message message = JsonSerializer.Deserialize<Message>(new MessageConverter().Convert("MANAGEDPOLICIESOUTOFSYNC", "MANAGEDPOLICIESOUTOFSYNC\u0002" + body))!;
        WebsocketProxy.DTO.ManagedPolicy policy = JsonSerializer.Deserialize<WebsocketProxy.DTO.ManagedPolicy[]>(message.Payload!)!.Single();
        Assert.Equal(PolicyId.ToString(), policy.UUID);
        Assert.Equal(3, policy.Version);
        Assert.Equal("0102030405060708", policy.Salt);
        WebsocketProxy.DTO.ManagedPolicyItem item = policy.Items.Single();
        Assert.False(item.Enabled);
        Assert.Equal(new HashedString("badword", Salt).ToString(), item.Term.Single());
        Assert.Equal(["Word", "Url"], item.Triggers);
        Assert.Equal(["TakeScreenShot"], item.Actions);
        Assert.Equal("Severe", item.Severity);
    }
}
