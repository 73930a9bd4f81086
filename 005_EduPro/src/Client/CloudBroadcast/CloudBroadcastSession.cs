using System;
using System.IO;
using System.Net;
using System.Reflection;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using log4net;

namespace Client.CloudBroadcast
{
    internal class CloudBroadcastSession : ICloudBroadcastSession
    {
        private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

        private const int DefaultImageBufferSize = 512000;
        public string Id { get; }
        public CancellationTokenSource TokenSource { get; set; }
        public event EventHandler<ImageEventArgs> ImageReceived;

        private readonly IStreamProvider _streamProvider;
        private readonly Action _closeBroadcast;

        public CloudBroadcastSession(string id, IStreamProvider streamProvider, Action closeBroadcast)
        {
            _closeBroadcast = closeBroadcast;
            Id = id;
            TokenSource = new CancellationTokenSource();
            _streamProvider = streamProvider;
        }

        public void StartImageReceipt(IPEndPoint endpoint)
        {
            Task.Run(async () => { await TryReadImagesFromStream(endpoint); }, TokenSource.Token);
        }

        public void Stop()
        {
            TokenSource.Cancel();
        }

        public async Task TryReadImagesFromStream(IPEndPoint endpoint)
        {
            try
            {
                await ReadImagesFromStream(endpoint);
            }
            catch (ObjectDisposedException)
            {
                Log.Info("TryReadImagesFromStream - Stream has closed");
            }
            catch (Exception e)
            {
                Log.Info(e);
                if (!TokenSource.Token.IsCancellationRequested)
                {
                    _closeBroadcast();
                }
            }
        }

        private async Task ReadImagesFromStream(IPEndPoint endpoint)
        {
            using (var stream = _streamProvider.GetStream(endpoint))
            using (var watchdog = new BroadcastWatchdog(_closeBroadcast))
            {
                TokenSource.Token.Register(() => { stream?.Close(); });

                await _streamProvider.SendMessage(stream, Encoding.UTF8.GetBytes(Id), TokenSource.Token);

                var buffer = new byte[DefaultImageBufferSize];

                Log.InfoFormat("Connected and sent ID {0}", Id);

                while (!TokenSource.Token.IsCancellationRequested)
                {
                    await _streamProvider.GetBytesFromStream(stream, buffer, 4, TokenSource.Token);
                    var imageSize = BitConverter.ToInt32(buffer, 0);
                    if (imageSize < 0)
                    {
                        throw new InvalidDataException($"Invalid image size: {imageSize}");
                    }

                    if (imageSize > buffer.Length)
                    {
                        // Grow buffer - this message is really big
                        buffer = new byte[imageSize];
                    }

                    await _streamProvider.GetBytesFromStream(stream, buffer, imageSize, TokenSource.Token);

                    ImageReceived?.Invoke(this, new ImageEventArgs(buffer, imageSize));

                    watchdog.Reset();
                }
            }
        }
    }
}
