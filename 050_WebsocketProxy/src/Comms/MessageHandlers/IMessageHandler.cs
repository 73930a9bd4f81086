using WebsocketProxy.Comms.ChromeOSClient;

namespace WebsocketProxy.Comms.MessageHandlers;

public interface IMessageHandler
{
    void HandleMessage(Message message);
}
