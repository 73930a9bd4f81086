using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.Text;
using log4net;
using Newtonsoft.Json.Linq;

namespace Client.CloudBroadcast
{
    public class CloudBroadcastDispatcher : IRoutingToClient
    {
        private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

        private readonly TcpListener _server;
        private readonly object _serverLock = new object();
        private readonly Dictionary<string, List<IBroadcastReceiver>> _knownClients = new Dictionary<string, List<IBroadcastReceiver>>();

        public CloudBroadcastDispatcher(IPAddress ipAddress)
        {
            _server = new TcpListener(ipAddress, 0) {ExclusiveAddressUse = true};
        }

        public void Start()
        {
            _server.Start();
            StartAccept();
        }

        public string LocalRelayPort => (_server.LocalEndpoint as IPEndPoint)?.Port.ToString() ?? "0";

        public string LocalAddress => (_server.LocalEndpoint as IPEndPoint)?.Address.ToString() ?? "127.0.0.1";
        

        private void StartAccept()
        {
            _server.BeginAcceptTcpClient(HandleIncomingConnection, _server);
        }

        private void HandleIncomingConnection(IAsyncResult result)
        {
            StartAccept();

            var client = _server.EndAcceptTcpClient(result);
            InitialiseClient(new BroadcastReceiver(client));
        }

        public void InitialiseClient(IBroadcastReceiver receiver)
        {
            var byteBuffer = new byte[1024];
            try
            {
                receiver.GetAllTheBytes(4, byteBuffer);
                var lengthToRead = BitConverter.ToInt32(byteBuffer, 0);
                if (lengthToRead < 0 || lengthToRead > byteBuffer.Length)
                {
                    Log.ErrorFormat("InitialiseClient: Invalid connection id length: {0}", lengthToRead);
                    receiver.Close();
                    return;
                }

                receiver.GetAllTheBytes(lengthToRead, byteBuffer);
                var str = Encoding.UTF8.GetString(byteBuffer, 0, lengthToRead);
                Log.InfoFormat("Got Connection Id: {0}", str);
                AddClient(str, receiver);
            }
            catch (Exception e)
            {
                Log.Debug("ProcessIncomingMessages: ", e);
            }
        }

        private void AddClient(string id, IBroadcastReceiver client)
        {
            lock (_serverLock)
            {
                if (_knownClients.TryGetValue(id, out var v))
                {
                    v.Add(client);
                    return;
                }

                _knownClients[id] = new List<IBroadcastReceiver> {client};
            }
        }

        public void Dispatch(JObject header, byte[] payload)
        {
            CloudDispatchHeader broadcastHeader;
            try
            {
                broadcastHeader = header.ToObject<CloudDispatchHeader>();
            }
            catch (Exception)
            {
                Log.ErrorFormat("CloudBroadcastDispatcher: Invalid header: {0}", header);
                return;
            }
            DispatchToAllClients(broadcastHeader, payload);
        }

        private void DispatchToAllClients(CloudDispatchHeader broadcastHeader, byte[] payload)
        {
            lock (_serverLock)
            {
                if (!_knownClients.TryGetValue(broadcastHeader.Id, out var clients))
                {
                    return;
                }

                foreach (var client in clients.ToList())
                {
                    try
                    {
                        // Send image size
                        client.Write(BitConverter.GetBytes(payload.Length), 0, 4);

                        // Then send the image
                        client.Write(payload, 0, payload.Length);
                    }
                    catch (Exception)
                    {
                        clients.Remove(client);
                    }
                }
            }
        }
    }
}
