using System;

namespace Client.CloudBroadcast
{
    public interface ICloudBroadcastSession
    {
        string Id { get; }

        event EventHandler<ImageEventArgs> ImageReceived;

        void Stop();
    }
}
