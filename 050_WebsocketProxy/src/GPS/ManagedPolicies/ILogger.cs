/*
 * Declares a single method that takes a message string to log.
 */
namespace WebsocketProxy.GPS.ManagedPolicies;

public interface ILogger
{
	void Log(string message);
}
