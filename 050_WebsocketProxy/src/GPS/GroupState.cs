/*
 * Group states numbered from zero, so Disabled is the default value.
 */
namespace WebsocketProxy.GPS;

public enum GroupState
{
	Disabled,
	Enabled,
	Scheduled,
}
