namespace WebsocketProxy.GPS;

/// <summary>
/// Policy kinds numbered 0 to 7; NotSet is the default.
/// </summary>
public enum PolicyType
{
	NotSet,
	Block,
	Allow,
	Whitelist,
	Action,
	Setting,
	Firewall,
	Mime,
}
