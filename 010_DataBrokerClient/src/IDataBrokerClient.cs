/*
 * Contract for the broker client: start asynchronously, with or without a client certificate,
 * stop, and report the connection status.
 */
using System.Security.Cryptography.X509Certificates;
using System.Threading.Tasks;
using DataBrokerClient.Client;

namespace DataBrokerClient
{
	public interface IDataBrokerClient
	{
		Task Start();
		Task Start(X509Certificate2 clientCertificate);
		void Stop();
		ConnectionStatus Status { get; }
	}
}
