using WebsocketProxy.Comms.ChromeOSClient;

namespace WebsocketProxy.Comms.MessageConversion.Converters;

public interface ISpecificMessageConverter
{
    string Convert(Message message);
    string Convert(string message);
}
