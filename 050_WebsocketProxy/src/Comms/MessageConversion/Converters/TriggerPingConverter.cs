namespace WebsocketProxy.Comms.MessageConversion.Converters;

/// <summary>
/// Group and policy changes (ADDGROUPMEMBERS, CREATEGROUP, ADDPOLICYITEM, ...): the client is told
/// to ping at once, so that the hashes in its PING1 fetch what changed.
/// </summary>
public class TriggerPingConverter() : DelimitedMessageConverter(false)
{
    public const string TriggerPing = "TRIGGERPING";

    protected override string ClientCommand(string command)
    {
        return TriggerPing;
    }
}
