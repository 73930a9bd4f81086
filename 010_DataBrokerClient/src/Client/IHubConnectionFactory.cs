/*
 * Contract for creating a hub connection wrapper from a hub URL and a query string.
 */
namespace DataBrokerClient.Client
{
	public interface IHubConnectionFactory
	{
		IHubConnectionWrapper GetConnection(string hubUrl, string queryString);
	}
}
