namespace WebsocketProxy.Comms.MessageConversion.Converters;

/// <summary>ENDBROADCAST: a console ends its broadcast to the client.</summary>
public class EndBroadcastConverter() : DelimitedMessageConverter(false);
