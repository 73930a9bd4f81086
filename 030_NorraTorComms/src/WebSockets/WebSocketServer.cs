using NorraTor.Comms.Connections;
using Microsoft.Extensions.Logging;
using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Net.WebSockets;
using System.Security.Cryptography;
using System.Text;
using System.Threading.Tasks;

namespace NorraTor.Comms.WebSockets
{
    // WebSocket server (RFC 6455 upgrade over a TCP listener); each client goes to the connection manager factory.
    internal class WebSocketServer : IWebSocketServer
    {
        private const string AcceptGuid = "258EAFA5-E914-47DA-95CA-C5AB0DC85B11";

        private readonly ILogger<WebSocketServer> _logger;
        private readonly IConnectionManagerFactory _connectionManagerFactory;
        private readonly TcpListener _listener;

        public WebSocketServer(ILogger<WebSocketServer> logger, IConnectionManagerFactory connectionManagerFactory, string host, int port)
        {
            _logger = logger;
            _connectionManagerFactory = connectionManagerFactory;
            _listener = new TcpListener(IPAddress.Parse(host), port);
        }

        public int Port => ((IPEndPoint)_listener.LocalEndpoint).Port;

        public Task Start()
        {
            _listener.Start();
            _logger.LogInformation($"Listening for WebSocket clients on {_listener.LocalEndpoint}");
            Task.Run(AcceptClients);
            return Task.CompletedTask;
        }

        public Task Stop()
        {
            _listener.Stop();
            return Task.CompletedTask;
        }

        private async Task AcceptClients()
        {
            while (true)
            {
                System.Net.Sockets.TcpClient client;
                try
                {
                    client = await _listener.AcceptTcpClientAsync();
                }
                catch (Exception)
                {
                    break;
                }

                _ = Task.Run(() => Upgrade(client));
            }
        }

        private async Task Upgrade(System.Net.Sockets.TcpClient client)
        {
            try
            {
                var stream = client.GetStream();
                var request = await ReadRequestHead(stream);
                var lines = request.Split(new[] { "\r\n" }, StringSplitOptions.RemoveEmptyEntries);
                var path = lines[0].Split(' ')[1];
                string key = null;
                foreach (var line in lines)
                {
                    if (line.StartsWith("Sec-WebSocket-Key:", StringComparison.OrdinalIgnoreCase))
                        key = line.Substring(line.IndexOf(':') + 1).Trim();
                }

                if (key == null)
                {
                    var refusal = Encoding.ASCII.GetBytes("HTTP/1.1 400 Bad Request\r\nContent-Length: 0\r\nConnection: close\r\n\r\n");
                    await stream.WriteAsync(refusal, 0, refusal.Length);
                    client.Close();
                    return;
                }

                string accept;
                using (var sha1 = SHA1.Create())
                    accept = Convert.ToBase64String(sha1.ComputeHash(Encoding.ASCII.GetBytes(key + AcceptGuid)));
                var response = Encoding.ASCII.GetBytes("HTTP/1.1 101 Switching Protocols\r\nUpgrade: websocket\r\nConnection: Upgrade\r\n" +
                                                       $"Sec-WebSocket-Accept: {accept}\r\n\r\n");
                await stream.WriteAsync(response, 0, response.Length);

                var webSocket = WebSocketProtocol.CreateFromStream(stream, true, null, TimeSpan.FromSeconds(30));
                var uri = new Uri($"ws://{client.Client.LocalEndPoint}{path}");
                _logger.LogInformation($"Client connected from {client.Client.RemoteEndPoint} ({uri})");
                _connectionManagerFactory.CreateConnection(webSocket, uri);
            }
            catch (Exception ex)
            {
                _logger.LogWarning($"WebSocket handshake failed: {ex.Message}");
                client.Close();
            }
        }

        private static async Task<string> ReadRequestHead(Stream stream)
        {
            var head = new StringBuilder();
            var one = new byte[1];
            while (head.Length < 4 || head.ToString(head.Length - 4, 4) != "\r\n\r\n")
            {
                if (await stream.ReadAsync(one, 0, 1) == 0 || head.Length > 16384)
                    throw new IOException("Incomplete WebSocket request.");
                head.Append((char)one[0]);
            }
            return head.ToString();
        }
    }
}
