/*
 * Two statuses where Locked is 0 and therefore the default.
 */
namespace WebsocketProxy.GPS;

public enum GroupStatus
{
	Locked,
	Open,
}
