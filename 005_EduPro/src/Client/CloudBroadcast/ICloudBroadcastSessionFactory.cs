using System;
using System.Net;

namespace Client.CloudBroadcast
{
    public interface ICloudBroadcastSessionFactory
    {
        ICloudBroadcastSession Connect(IPEndPoint endpoint, string sessionId, Action stop);
    }
}
