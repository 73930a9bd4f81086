/*
 * Declares a factory that builds a hub connection wrapper from a URL and query string.
 */
namespace ConnectionServiceClient
{
    public interface IHubConnectionFactory
    {
        IHubConnectionWrapper Build(string url, string queryString);
    }
}
