using WebsocketProxy.GPS.Policies;

namespace WebsocketProxy.Comms.MessageConversion.Converters;

/// <summary>POLICIESOUTOFSYNC: the client's policies are out of date; the body carries the policies (XML).</summary>
public class PoliciesOutOfSyncConverter() : XmlDocumentConverter<clsPolicies>();
