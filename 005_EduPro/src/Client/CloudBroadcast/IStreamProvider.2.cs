using System.IO;
using System.Net;
using System.Threading;

namespace Client.CloudBroadcast
{
    public interface IStreamProvider
    {
        Stream GetStream(IPEndPoint endpoint);
        System.Threading.Tasks.Task SendMessage(Stream stream, byte[] message, CancellationToken cancellationToken);
        System.Threading.Tasks.Task<int> GetBytesFromStream(Stream stream, byte[] buffer, int messageSize, CancellationToken cancellationToken);
    }
}
