namespace WebsocketProxy.Comms.MessageConversion.Converters;

/// <summary>PINGROUPJOINWITHAD: the client joins a pin group with directory credentials.</summary>
public class PinGroupJoinWithADConverter() : DelimitedMessageConverter(true, "PinCode", "Domain", "UserName", "Password");
