using WebsocketProxy.DTO;

namespace WebsocketProxy.Comms.MessageConversion.Converters;

/// <summary>CLIENTINFO: the information of a client, the answer to GETINFOFORCLIENT.</summary>
public class ClientInfoConverter() : DelimitedMessageConverter(false, nameof(ClientInfo.Id), nameof(ClientInfo.OperatingSystem));
