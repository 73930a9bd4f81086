namespace WebsocketProxy.Comms.MessagePayloads;

public class AnnounceMessage(int permanentClientID)
{
    public int PermanentClientID { get; } = permanentClientID;
}
