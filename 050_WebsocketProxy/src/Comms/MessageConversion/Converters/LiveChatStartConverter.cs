namespace WebsocketProxy.Comms.MessageConversion.Converters;

/// <summary>LIVECHATSTART: a console starts a live chat with the client.</summary>
public class LiveChatStartConverter() : DelimitedMessageConverter(false, "ConsoleUser");
