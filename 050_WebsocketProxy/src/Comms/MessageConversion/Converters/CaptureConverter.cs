namespace WebsocketProxy.Comms.MessageConversion.Converters;

/// <summary>CAPTURE: a policy term matched on the client.</summary>
public class CaptureConverter() : DelimitedMessageConverter(true, "Severity", "Term", "Url", "Title");
