namespace WebsocketProxy.GPS;

/// <summary>
/// The login window a pin group uses.
/// </summary>
public enum PinGroupType
{
	Default,
	UserBased,
	Windows,
	Badge,
}
