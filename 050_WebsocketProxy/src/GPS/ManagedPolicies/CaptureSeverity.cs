/*
 * Capture severities numbered 0 to 2, with Minor as the default.
 */
namespace WebsocketProxy.GPS.ManagedPolicies;

public enum CaptureSeverity
{
	Minor,
	Moderate,
	Severe,
}
