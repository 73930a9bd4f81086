namespace WebsocketProxy.Comms.MessageConversion.Converters;

/// <summary>SCREENSHOTRECV: the client's screenshot, a reply to consoles.</summary>
public class ScreenshotRecvConverter() : DelimitedMessageConverter(false, "ImageData");
