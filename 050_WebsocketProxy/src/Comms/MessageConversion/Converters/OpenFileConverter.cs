namespace WebsocketProxy.Comms.MessageConversion.Converters;

/// <summary>OPENFILE: a console opens a file or web address on the client.</summary>
public class OpenFileConverter() : DelimitedMessageConverter(false, "File", "Parameters");
