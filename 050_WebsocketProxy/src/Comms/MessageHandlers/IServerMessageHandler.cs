namespace WebsocketProxy.Comms.MessageHandlers;

public interface IServerMessageHandler
{
    void HandleMessage(string message);
}
