/*
 * Abstraction over a SignalR client hub connection: client certificates, error, closed and
 * state-change events, connection id, tracing, hub proxy creation, and starting and stopping.
 */
using System;
using System.IO;
using System.Security.Cryptography.X509Certificates;
using System.Threading.Tasks;
using Microsoft.AspNet.SignalR.Client;

namespace DataBrokerClient.Client
{
	public interface IHubConnectionWrapper
	{
		void AddClientCertificate(X509Certificate2 clientCertificate);
		event Action<Exception> Error;
		event Action Closed;
		event Action<StateChange> StateChange;
		string ConnectionId { get; set; }
		IHubProxyWrapper CreateHubProxy(string insighthub);
		TraceLevels TraceLevel { get; set; }
		TextWriter TraceWriter { get; set; }
		ConnectionState State { get; }
		void Stop();
		/// <summary>
		/// Start returns a task that callers await, while Stop is synchronous.
		/// </summary>
		Task Start();
	}
}
