namespace WebsocketProxy.Comms.MessageConversion.Converters;

/// <summary>SENDOPENWINDOWS: a console asks the client for its open windows (tabs).</summary>
public class SendOpenWindowsConverter() : DelimitedMessageConverter(false);
