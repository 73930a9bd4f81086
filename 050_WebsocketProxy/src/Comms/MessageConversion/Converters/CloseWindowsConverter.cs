namespace WebsocketProxy.Comms.MessageConversion.Converters;

/// <summary>CLOSEWINDOWS: a console closes windows (tabs) on the client.</summary>
public class CloseWindowsConverter() : DelimitedMessageConverter(false, "Windows");
