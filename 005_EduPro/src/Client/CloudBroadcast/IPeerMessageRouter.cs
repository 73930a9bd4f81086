using System;
using System.Reflection;
using Newtonsoft.Json.Linq;
using log4net;
using System.Collections.Generic;

namespace Client.CloudBroadcast
{
    public interface IPeerMessageRouter
    {
        void Register(string type, IRoutingToClient clientRoute);

        void Register(string type, IRoutingToCloud cloudRoute);

        void RouteToClient(byte[] message);

        void RouteToCloud(string type, string message, string clientId);
    }

    public interface IRoutingToClient
    {
        void Dispatch(JObject header , byte[] payload);
    }

    public interface IRoutingToCloud
    {
        void SendOutgoing(string message, string clientId);
    }

    public class PeerMessageRouter : IPeerMessageRouter
    {
        private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

        private readonly Dictionary<string, IRoutingToClient> _clientMap = new Dictionary<string, IRoutingToClient>();

        private readonly Dictionary<string, IRoutingToCloud> _cloudMap = new Dictionary<string, IRoutingToCloud>();


        public void Register(string type, IRoutingToClient clientRoute)
        {
            if (type == null) throw new ArgumentNullException(nameof(type));
            if (clientRoute == null) throw new ArgumentNullException(nameof(clientRoute));

            _clientMap[type] = clientRoute;
        }

        public void Register(string type, IRoutingToCloud cloudRoute)
        {
            if (type == null) throw new ArgumentNullException(nameof(type));
            if (cloudRoute == null) throw new ArgumentNullException(nameof(cloudRoute));

            _cloudMap[type] = cloudRoute;
        }

        public void RouteToClient(byte[] message)
        {
            if (message == null || message.Length < 4)
            {
                Log.Error("PeerMessageRouter: Message was invalid");
                return;
            }

            var length = BitConverter.ToInt32(message, 0);
            if (length <= 0 || length > message.Length - 4)
            {
                Log.Error("PeerMessageRouter: Message Header was invalid");
                return;
            }

            try
            {
                RouteMessageToClient(message, length);
            }
            catch (Exception e)
            {
                Log.ErrorFormat("PeerMessageRouter: Exception while routing message to client: {0}", e);
            }
        }

        private void RouteMessageToClient(byte[] message, int headerLength)
        {
            var header = JObject.Parse(System.Text.Encoding.UTF8.GetString(message, 4, headerLength));

            var payload = new byte[message.Length - headerLength - 4];
            Array.Copy(message, 4 + headerLength, payload, 0, payload.Length);

            var type = header["type"]?.Value<string>();
            if (type == null)
            {
                Log.Error("PeerMessageRouter: Message did not have a type");
                return;
            }
            
            RemoteControl.WebRtcStatisticsReporter.LogMessageStatistics(header);
            if (_clientMap.TryGetValue(type, out var router))
            {
                router.Dispatch(header, payload);
            }
            else
            {
                Log.WarnFormat("Could not route message. Type: {0}", type);
            }
        }

        public void RouteToCloud(string type, string message, string clientId)
        {
            if (message == null)
            {
                Log.Error("PeerMessageRouter: Message was null");
                return;
            }
            
            if (type == null)
            {
                Log.Error("PeerMessageRouter: Message type was null");
                return;
            }
            
            try
            {
                if (_cloudMap.TryGetValue(type, out var router))
                {
                    router.SendOutgoing(message, clientId);
                }
            }
            catch (Exception e)
            {
                Log.ErrorFormat("PeerMessageRouter: Exception while routing message of type '{0}' to cloud: {1}",
                    type, e);
            }
        }
    }
}
