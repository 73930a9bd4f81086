/*
 * Policy states numbered 0 to 2; Disabled is the default.
 */
namespace WebsocketProxy.GPS;

public enum PolicyState
{
	Disabled,
	Enabled,
	Scheduled,
}
