using System;
using System.Net;

namespace Client.CloudBroadcast
{
    public class CloudBroadcastSessionFactory : ICloudBroadcastSessionFactory
    {
        public ICloudBroadcastSession Connect(IPEndPoint endpoint, string sessionId, Action closeBroadcast)
        {
            var session = new CloudBroadcastSession(sessionId, new StreamProvider(), closeBroadcast);
            session.StartImageReceipt(endpoint);
            return session;
        }
    }
}
