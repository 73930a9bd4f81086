using WebsocketProxy.DTO;

namespace WebsocketProxy.Comms.MessageConversion.Converters;

/// <summary>GETINFOFORCLIENT: the client asks for the information of another client.</summary>
public class GetInfoForClientConverter() : DelimitedMessageConverter(true, nameof(GetInfoForClient.Id));
