/*
 * Low, Medium and High map to 0, 1 and 2, so Low is the default.
 */
namespace WebsocketProxy.GPS;

public enum GroupPriorityType
{
	Low,
	Medium,
	High,
}
