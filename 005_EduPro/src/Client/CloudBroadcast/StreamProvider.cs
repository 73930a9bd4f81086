using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.Threading;
using System.Threading.Tasks;
using log4net;

namespace Client.CloudBroadcast
{
    internal class StreamProvider : IStreamProvider
    {
        private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

        public Stream GetStream(IPEndPoint endpoint)
        {
            var tcpClient = new TcpClient();
            tcpClient.Connect(endpoint);
            
            return tcpClient.GetStream();
        }
        
        public async Task SendMessage(Stream stream, byte[] message, CancellationToken cancellationToken)
        {
            await stream?.WriteAsync(BitConverter.GetBytes(message.Length), 0, 4, cancellationToken);
            await stream?.WriteAsync(message, 0, message.Length, cancellationToken);
        }

        public async Task<int> GetBytesFromStream(Stream stream, byte[] buffer, int messageSize, CancellationToken cancellationToken)
        {
            var bytesRead = 0;
            while (bytesRead != messageSize)
            {
                var previouslyRead = bytesRead;
                var readAsync = await stream?.ReadAsync(buffer, bytesRead, messageSize - bytesRead, cancellationToken);
                if (readAsync == 0)
                {
                    throw new EndOfStreamException();
                }
                bytesRead = previouslyRead + readAsync;
            }
            return bytesRead;
        }
    }
}
