namespace WebsocketProxy.Comms.MessageConversion.Converters;

/// <summary>ENABLEPOLICYITEM: a managed policy item is enabled.</summary>
public class EnablePolicyItemConverter() : DelimitedMessageConverter(false, "PolicyId", "ItemId");
