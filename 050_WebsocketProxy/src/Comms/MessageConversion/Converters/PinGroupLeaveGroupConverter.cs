namespace WebsocketProxy.Comms.MessageConversion.Converters;

/// <summary>PINGROUPLEAVEGROUP: the client leaves a pin group.</summary>
public class PinGroupLeaveGroupConverter() : DelimitedMessageConverter(true, "GroupName");
