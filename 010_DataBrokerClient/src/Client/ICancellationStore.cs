/*
 * Contract for issuing, cancelling and removing cancellation tokens keyed by a request id.
 */
using System.Threading;

namespace DataBrokerClient.Client
{
	public interface ICancellationStore
	{
		CancellationToken BuildToken(string requestId);
		void Cancel(string requestID);
		void RemoveRequest(string requestID);
	}
}
