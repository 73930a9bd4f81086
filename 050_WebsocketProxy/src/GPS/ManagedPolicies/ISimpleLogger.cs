/*
 * Extends ILogger, so implementers provide Log as well as Log2 and ShareLogs.
 */
namespace WebsocketProxy.GPS.ManagedPolicies;

public interface ISimpleLogger : ILogger
{
	void Log2(string msg);
	void ShareLogs();
}
