/*
 * Two fallback choices; DoNotMonitor is 0 and so the default value.
 */
namespace WebsocketProxy.GPS;

public enum FallbackAction
{
	DoNotMonitor,
	Monitor,
}
