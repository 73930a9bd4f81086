using System.IO;
using System.Net;
using System.Threading;
using System.Threading.Tasks;

namespace Client.CloudBroadcast
{
    public interface IStreamProvider
    {
        Stream GetStream(IPEndPoint endpoint);
        
        Task SendMessage(Stream stream, byte[] message, CancellationToken cancellationToken);
        
        Task<int> GetBytesFromStream(Stream stream, byte[] buffer, int messageSize, CancellationToken cancellationToken);
    }
}
