namespace WebsocketProxy.Comms.MessageConversion.Converters;

/// <summary>LIVECHATMESSAGE: a live chat message between console and client.</summary>
public class LiveChatMessageConverter() : DelimitedMessageConverter(false, "Message");
