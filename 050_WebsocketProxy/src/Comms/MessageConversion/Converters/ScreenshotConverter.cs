namespace WebsocketProxy.Comms.MessageConversion.Converters;

/// <summary>SCREENSHOT: a console asks the client for a screenshot.</summary>
public class ScreenshotConverter() : DelimitedMessageConverter(false, "Scale");
