using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.Security.Cryptography;
using System.Threading;
using ApplicationDataDLL;
using log4net;
using Newtonsoft.Json.Linq;
using Server;
using TaltetraCommon;

namespace CyviVik
{
    /// <summary>
    /// The server's TCP port for the clients (agents and the websocket proxy): every message is a 4-byte little-endian
    /// length and UTF-8 text. A client proves the pre-shared key (AUTHENTICATE_L2 / CHALLENGE_L2 / RESPONSE_L2 /
    /// SERVER_AUTH_L2 / CLIENT_AUTH_L2), joins the server's clients with ANNOUNCE, and its further messages go to the
    /// server's dispatch. Settings: config.json "client_listener" {Address, Port, PreSharedKey}.
    /// </summary>
    public class ClientListener
    {
        private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);
        private readonly ServerMessageHandler _messageHandler;
        private readonly Clients _clients;
        private readonly ConcurrentDictionary<int, ClientConnection> _connections = new ConcurrentDictionary<int, ClientConnection>();
        private readonly string _preSharedKey;
        private readonly TcpListener _listener;
        private readonly Action<IEnumerable<IClient>> _statusChanged;
        private int _lastId;

        /// <param name="settings">config.json's "client_listener" section, or null for the defaults</param>
        /// <param name="statusChanged">told of a client that announced itself or disconnected</param>
        public ClientListener(ServerMessageHandler messageHandler, Clients clients, JToken settings, Action<IEnumerable<IClient>> statusChanged)
        {
            _messageHandler = messageHandler;
            _clients = clients;
            _statusChanged = statusChanged;
            _preSharedKey = (string)settings?["PreSharedKey"] ?? "";
            _listener = new TcpListener(IPAddress.Parse((string)settings?["Address"] ?? "127.0.0.1"), (int?)settings?["Port"] ?? 5555);
        }

        public int Port => ((IPEndPoint)_listener.LocalEndpoint).Port;

        public void Start()
        {
            _listener.Start();
            Log.InfoFormat("Listening for clients on {0}", _listener.LocalEndpoint);
            new Thread(Accept) { IsBackground = true, Name = "ClientListener" }.Start();
        }

        public void Stop()
        {
            _listener.Stop();
            foreach (var connection in _connections.Values)
                connection.Close();
        }

        private void Accept()
        {
            try
            {
                while (true)
                {
                    var connection = new ClientConnection(Interlocked.Increment(ref _lastId), _listener.AcceptTcpClient());
                    _connections[connection.ID] = connection;
                    new Thread(() => Serve(connection)) { IsBackground = true, Name = "Client " + connection.ID }.Start();
                }
            }
            catch (Exception ex)
            {
                Log.Info("Client listener stopped: " + ex.Message);
            }
        }

        private void Serve(ClientConnection connection)
        {
            try
            {
                var authenticate = connection.Read();
                if (!authenticate.StartsWith("AUTHENTICATE_L2\u0002"))
                    return;
                var salt = authenticate.Substring("AUTHENTICATE_L2\u0002".Length);
                var random = new byte[64];
                using (var generator = RandomNumberGenerator.Create())
                    generator.GetBytes(random);
                var nonce = clsServerProtocol.Hex(random);
                connection.SendMessageToClient("CHALLENGE_L2", nonce);
                if (connection.Read() != "RESPONSE_L2\u0002" + clsServerProtocol.ChallengeResponse(_preSharedKey, salt, nonce))
                {
                    Log.WarnFormat("Client {0} refused: wrong answer to the challenge", connection.ID);
                    return;
                }
                connection.SendMessageToClient("SERVER_AUTH_L2", "OK");
                if (connection.Read() != "CLIENT_AUTH_L2\u0002OK")
                    return;
                while (true)
                {
                    var message = connection.Read();
                    // the websocket proxy announces its client with the fields alone, without the command
                    if (message.StartsWith("ANNOUNCE\u0002") || (message.IndexOf('\u0002') < 0 && message.Contains('\u0003')))
                        Announce(connection, message.Substring(message.IndexOf('\u0002') + 1).Split('\u0003'));
                    else
                        Dispatch(connection, message);
                }
            }
            catch (Exception ex)
            {
                Log.InfoFormat("Client {0} disconnected: {1}", connection.ID, ex.Message);
            }
            finally
            {
                _connections.TryRemove(connection.ID, out _);
                _clients.Remove(connection);
                connection.Close();
                if (connection.Status == StatusType.Online)
                {
                    connection.Status = StatusType.STATUS_OFFLINE;
                    _statusChanged(new[] { connection });
                }
            }
        }

        private void Announce(ClientConnection connection, string[] fields)
        {
            connection.ComputerName = fields[0];
            connection.UserName = fields.ElementAtOrDefault(1) ?? "";
            connection.UserFullName = fields.ElementAtOrDefault(2) ?? "";
            connection.ClientVersionAsString = fields.ElementAtOrDefault(4) ?? "";
            if (connection.Status != StatusType.Online)
            {
                connection.Status = StatusType.Online;
                _clients.Add(connection);
            }
            Log.InfoFormat("Client {0} announced: {1} {2}", connection.ID, connection.ComputerName, connection.UserName);
            _statusChanged(new[] { connection });
            connection.SendMessageToClient("ANNOUNCE\u0001\u0001", connection.ID.ToString());
        }

        private void Dispatch(ClientConnection connection, string message)
        {
            try
            {
                _messageHandler.HandleReceivedData(message, connection.ID);
            }
            catch (Exception ex)
            {
                Log.Error("Message from client " + connection.ID + " failed", ex);
            }
        }

        /// <summary>One connected client: its socket, and the details its ANNOUNCE gave.</summary>
        private class ClientConnection : IClient
        {
            private readonly TcpClient _client;
            private readonly NetworkStream _stream;
            private readonly object _sendLock = new object();

            public ClientConnection(int id, TcpClient client)
            {
                ID = id;
                _client = client;
                _stream = client.GetStream();
            }

            public int ID { get; }
            public string ComputerName { get; set; } = "";
            public string UserName { get; set; } = "";
            public string UserFullName { get; set; } = "";
            public int SessionID => 0;
            public StatusType Status { get; set; } = StatusType.Unknown;
            public ClientType TypeOfClient => ClientType.Student;
            public OperatingSystemType OperatingSystem => OperatingSystemType.Windows;
            public string ClientVersionAsString { get; set; } = "";
            public DateTime LastCommunicatedAtUtc { get; private set; } = DateTime.UtcNow;

            public void SendMessageToClient(string messageName, string message)
            {
                var frame = clsServerProtocol.Frame("-1|" + messageName + "\u0002" + message);
                try
                {
                    lock (_sendLock)
                        _stream.Write(frame, 0, frame.Length);
                }
                catch (Exception ex) when (ex is IOException || ex is ObjectDisposedException)
                {
                    Log.WarnFormat("Unable to send {0} to client {1}: {2}", messageName, ID, ex.Message);
                }
            }

            public string Read()
            {
                var text = clsServerProtocol.ReadFrame(_stream);
                LastCommunicatedAtUtc = DateTime.UtcNow;
                return text;
            }

            public void Close()
            {
                _client.Close();
            }
        }
    }
}
