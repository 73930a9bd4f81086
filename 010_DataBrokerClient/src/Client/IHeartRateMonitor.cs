/*
 * Contract for a heartbeat monitor. It runs over a hub proxy and connection, its period can be
 * changed, and it raises an event when a heartbeat fails.
 */
using System;

namespace DataBrokerClient.Client
{
	public interface IHeartRateMonitor
	{
		void Start(IHubProxyWrapper proxy, IHubConnectionWrapper connection, string serverId);
		void Stop();
		void ChangePeriodTo(TimeSpan period);
		event Action HeartbeatFailed;
		void HeartbeatReceived(string receivedServerId);
	}
}
