/*
 * Creates a token used to track a reply to a client request.
 */
namespace Server.ClientRequests
{
    public interface IClientResponseAwaiter
    {
        ClientRequestToken CreateRequestToken();
    }
}
