namespace WebsocketProxy.Comms.MessageConversion.Converters;

/// <summary>GETNAMEOVERRIDESRESPONSE: the name overrides for the client.</summary>
public class GetNameOverridesResponseConverter() : DelimitedMessageConverter(false, "NameOverrides");
