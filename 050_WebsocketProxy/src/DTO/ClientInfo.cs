/*
 * Pairs an integer client id with an integer operating system value, both fixed at construction.
 */
namespace WebsocketProxy.DTO
{
    public class ClientInfo
    {
        public int Id { get; }
        public int OperatingSystem { get; }

        public ClientInfo(int id, int os)
        {
            Id = id;
            OperatingSystem = os;
        }
    }
}
