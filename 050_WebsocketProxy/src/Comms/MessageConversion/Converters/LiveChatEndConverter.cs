namespace WebsocketProxy.Comms.MessageConversion.Converters;

/// <summary>LIVECHATEND: the live chat ends.</summary>
public class LiveChatEndConverter() : DelimitedMessageConverter(false);
