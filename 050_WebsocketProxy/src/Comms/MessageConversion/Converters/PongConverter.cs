namespace WebsocketProxy.Comms.MessageConversion.Converters;

/// <summary>PONG: the answer to PING1.</summary>
public class PongConverter() : DelimitedMessageConverter(false);
