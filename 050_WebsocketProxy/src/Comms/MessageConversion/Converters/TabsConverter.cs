namespace WebsocketProxy.Comms.MessageConversion.Converters;

/// <summary>MYOPENWINDOWS: the client's open windows (browser tabs), a reply to consoles.</summary>
public class TabsConverter() : DelimitedMessageConverter(false, "Tabs");
