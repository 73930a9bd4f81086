namespace WebsocketProxy.Comms.MessageConversion.Converters;

/// <summary>PINGROUPJOINWITHUSERNAME: the client joins a pin group under a user name.</summary>
public class PinGroupJoinWithUsernameConverter() : DelimitedMessageConverter(true, "PinCode", "UserName");
