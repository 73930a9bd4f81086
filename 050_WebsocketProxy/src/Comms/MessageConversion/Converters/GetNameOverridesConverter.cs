namespace WebsocketProxy.Comms.MessageConversion.Converters;

/// <summary>GETNAMEOVERRIDES: the client asks for its name overrides.</summary>
public class GetNameOverridesConverter() : DelimitedMessageConverter(true);
