using WebsocketProxy.Comms.ChromeOSClient;

namespace WebsocketProxy.Comms.MessageConversion;

public interface IMessageConverter
{
    /// <summary>A client message to the server's delimited form.</summary>
    string Convert(string messageName, Message message);

    /// <summary>A server message to the client's JSON form.</summary>
    string Convert(string messageName, string message);
}
