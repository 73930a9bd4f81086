/*
 * Wraps a single client id as a read-only value.
 */
namespace WebsocketProxy.DTO
{
    public class GetInfoForClient
    {
        public int Id { get; }

        public GetInfoForClient(int id)
        {
            Id = id;
        }
    }
}
