namespace WebsocketProxy.Comms.MessageConversion.Converters;

/// <summary>AUPSIGNATURE: the user's signature of the acceptable use policy.</summary>
public class AUPSignatureConverter() : DelimitedMessageConverter(true, "UserName", "Signature");
