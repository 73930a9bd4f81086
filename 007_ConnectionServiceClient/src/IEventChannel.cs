/*
 * Declares an asynchronous sink for server events, which ICloudConnector extends.
 */
using System.Threading.Tasks;

namespace ConnectionServiceClient
{
    public interface IEventChannel
    {
        Task SendEvent(ServerEvent serverEvent);
    }
}
