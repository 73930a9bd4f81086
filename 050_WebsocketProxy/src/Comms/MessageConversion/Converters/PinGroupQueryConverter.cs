namespace WebsocketProxy.Comms.MessageConversion.Converters;

/// <summary>PINGROUPQUERY: the client asks about the pin group with a pin code.</summary>
public class PinGroupQueryConverter() : DelimitedMessageConverter(true, "PinCode");
