/*
 * Severity levels numbered 0 to 2, matching CaptureSeverity name for name and number for number.
 */
namespace WebsocketProxy.GPS;

public enum SeverityLevel
{
	Minor,
	Moderate,
	Severe,
}
