namespace WebsocketProxy.Comms.MessageConversion.Converters;

/// <summary>PINGROUPJOIN: the client joins a pin group.</summary>
public class PinGroupJoinConverter() : DelimitedMessageConverter(true, "PinCode", "UserName");
