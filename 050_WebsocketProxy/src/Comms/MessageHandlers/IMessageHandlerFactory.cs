using WebsocketProxy.Comms.Connections;

namespace WebsocketProxy.Comms.MessageHandlers;

public interface IMessageHandlerFactory
{
    IMessageHandler CreateChromeOSMessageHandler(IConnection connection);
    IServerMessageHandler CreateEdProServerMessageHandler(IConnection connection);
    IMessageHandler CreateProxyMessageHandler(IConnection connection);
}
