namespace WebsocketProxy.Comms.MessageConversion.Converters;

/// <summary>DISABLEPOLICYITEM: a managed policy item is disabled.</summary>
public class DisablePolicyItemConverter() : DelimitedMessageConverter(false, "PolicyId", "ItemId");
