namespace WebsocketProxy.Comms.MessageConversion.Converters;

/// <summary>STOPOPENWINDOWS: a console stops asking for the client's open windows.</summary>
public class StopOpenWindowsConverter() : DelimitedMessageConverter(false);
