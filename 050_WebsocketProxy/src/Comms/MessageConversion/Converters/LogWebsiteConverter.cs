namespace WebsocketProxy.Comms.MessageConversion.Converters;

/// <summary>LOGWEBSITE: a website the client visited.</summary>
public class LogWebsiteConverter() : DelimitedMessageConverter(true, "Url", "Title");
