using WebsocketProxy.GPS.Groups;

namespace WebsocketProxy.Comms.MessageConversion.Converters;

/// <summary>GROUPSOUTOFSYNC: the client's groups are out of date; the body carries the groups (XML).</summary>
public class GroupsOutOfSyncConverter() : XmlDocumentConverter<clsGroup[]>();
