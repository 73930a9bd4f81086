namespace WebsocketProxy.Comms.MessageConversion.Converters;

/// <summary>DESKTOPVIEW: a console views the client's desktop.</summary>
public class DesktopViewConverter() : DelimitedMessageConverter(false, "Scale");
