namespace WebsocketProxy.Comms.MessageConversion.Converters;

/// <summary>SENDMESSAGE: a message from a console to the client's user.</summary>
public class SendMessageConverter() : DelimitedMessageConverter(false, "Message", "NoTimeout");
