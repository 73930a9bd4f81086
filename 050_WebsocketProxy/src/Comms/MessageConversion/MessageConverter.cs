/*
 * Translates message bodies between the client's JSON `Message` form and the server's delimited
 * text form by looking up a per-command converter. The constructor builds a fixed table from
 * command name to converter, and both `Convert` overloads go through `GetConverter` and then
 * delegate the whole translation to the converter they find. The `Message` overload is fed by the
 * ChromeOS and proxy handlers, and the `string` overload by the server handler. The table is
 * filled only in the constructor and only read afterwards, so supporting a new command means
 * adding one entry here.
 */
using WebsocketProxy.Comms.ChromeOSClient;
using WebsocketProxy.Comms.MessageConversion.Converters;

namespace WebsocketProxy.Comms.MessageConversion;

public class MessageConverter : IMessageConverter
{
    public const char Delim1 = '\u0001';
    public const char Delim2 = '\u0002';

    /// <summary>
    /// Keys use the default case-sensitive string comparison, so "ping1" would not match "PING1".
    /// The collection initializer calls `Add`, so a duplicated key throws while the converter is
    /// being constructed.
    /// </summary>
    private readonly Dictionary<string, ISpecificMessageConverter> _converters;

    public MessageConverter()
    {
        // One instance is shared by the eight group and policy edit commands below, so it must not
        // keep any state that belongs to a single message.
        var triggerPingConverter = new TriggerPingConverter();
        _converters = new Dictionary<string, ISpecificMessageConverter>
        {
            { "PING1", new Ping1Converter() },
            { "GROUPSOUTOFSYNC", new GroupsOutOfSyncConverter() },
            { "POLICIESOUTOFSYNC", new PoliciesOutOfSyncConverter() },
            { "SETTINGSOUTOFSYNC", new SettingsOutOfSyncConverter() },
            { "MANAGEDPOLICIESOUTOFSYNC", new ManagedPoliciesOutOfSyncConverter() },
            { "DESKTOPSEND", new DesktopSendConverter() },
            { "SCREENSHOT", new ScreenshotConverter() },
            { "SENDOPENWINDOWS", new SendOpenWindowsConverter() },
            { "STOPOPENWINDOWS", new StopOpenWindowsConverter() },
            { "MYOPENWINDOWS", new TabsConverter() },
            { "ADDGROUPMEMBERS",                triggerPingConverter },
            { "REMOVEGROUPMEMBERS",             triggerPingConverter },
            { "ADDPOLICYITEM",                  triggerPingConverter },
            { "REMOVEPOLICYITEM",               triggerPingConverter },
            { "ADDGROUPPOLICY",                 triggerPingConverter },
            { "REMOVEGROUPPOLICY",              triggerPingConverter },
            { "CREATEGROUP",                    triggerPingConverter },
            { "REMOVEGROUP",                    triggerPingConverter },
            { "TCS", new TcsConverter() },
            { "SCREENSHOTRECV", new ScreenshotRecvConverter() },
            { "AUPSIGNATURE", new AUPSignatureConverter() },
            { "OPENFILE", new OpenFileConverter() },
            { "CAPTURE", new CaptureConverter() },
            { "LOGWEBSITE", new LogWebsiteConverter() },
            { "CLOSEWINDOWS", new CloseWindowsConverter() },
            { "BRINGTOFOCUS", new BringToFocusConverter() },
            { "GETNAMEOVERRIDES", new GetNameOverridesConverter() },
            { "GETNAMEOVERRIDESRESPONSE", new GetNameOverridesResponseConverter() },
            { "GETINFOFORCLIENT", new GetInfoForClientConverter() },
            { "CLIENTINFO", new ClientInfoConverter() },
            { "SENDMESSAGE", new SendMessageConverter() },
            { "DESKTOPVIEW", new DesktopViewConverter() },
            { "LIVECHAT", new LiveChatConverter() },
            { "LIVECHATSTART", new LiveChatStartConverter() },
            { "LIVECHATMESSAGE", new LiveChatMessageConverter() },
            { "LIVECHATEND", new LiveChatEndConverter() },
            { "ASKQUESTION", new AskQuestionConverter() },
            { "STOPQUESTION", new StopQuestionConverter() },
            { "ANSWERQUESTION", new AnswerQuestionConverter() },
            { "PINGROUPQUERY", new PinGroupQueryConverter() },
            { "PINGROUPJOIN", new PinGroupJoinConverter() },
            { "PINGROUPJOINWITHAD", new PinGroupJoinWithADConverter() },
            { "PINGROUPJOINWITHUSERNAME", new PinGroupJoinWithUsernameConverter() },
            { "PINGROUPLEAVEGROUP", new PinGroupLeaveGroupConverter() },
            { "ENABLEPOLICYITEM", new EnablePolicyItemConverter() },
            { "DISABLEPOLICYITEM", new DisablePolicyItemConverter() },
            { "ENDBROADCAST", new EndBroadcastConverter() },
            { "PONG", new PongConverter() }
        };
    }

    /// <summary>
    /// Both overloads throw `ArgumentException` for an unknown command name, and any exception from
    /// the converter itself passes through unchanged, so callers must catch either one.
    /// </summary>
    public string Convert(string messageName, Message message)
    {
        return GetConverter(messageName).Convert(message);
    }

    public string Convert(string messageName, string message)
    {
        return GetConverter(messageName).Convert(message);
    }

    /// <summary>
    /// A null `messageName` makes `ContainsKey` throw `ArgumentNullException` rather than the "No
    /// converter found" error below.
    /// </summary>
    private ISpecificMessageConverter GetConverter(string messageName)
    {
        if (!_converters.ContainsKey(messageName))
        {
            throw new ArgumentException("No converter found for command " + messageName);
        }
        return _converters[messageName];
    }
}
