namespace WebsocketProxy.Comms.MessageConversion.Converters;

/// <summary>LIVECHAT: a live chat line.</summary>
public class LiveChatConverter() : DelimitedMessageConverter(false, "Message");
