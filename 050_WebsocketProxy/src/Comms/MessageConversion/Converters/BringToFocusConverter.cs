namespace WebsocketProxy.Comms.MessageConversion.Converters;

/// <summary>BRINGTOFOCUS: a console brings a window (tab) to the front on the client.</summary>
public class BringToFocusConverter() : DelimitedMessageConverter(false, "Window");
