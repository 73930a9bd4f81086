/*
 * Three capture actions numbered 0 to 2; RecordScreen is the default.
 */
namespace WebsocketProxy.GPS.ManagedPolicies;

public enum ActionType
{
	RecordScreen,
	TakeScreenShot,
	EmailAlert,
}
