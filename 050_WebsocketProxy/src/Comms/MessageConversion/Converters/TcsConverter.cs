namespace WebsocketProxy.Comms.MessageConversion.Converters;

/// <summary>TCS: the terms and conditions the client's user accepted.</summary>
public class TcsConverter() : DelimitedMessageConverter(true, "Text");
