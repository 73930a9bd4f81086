using System;
using System.IO;
using System.Linq;
using System.Net.Sockets;
using System.Reflection;
using System.Security.Cryptography;
using System.Text;
using System.Threading;
using log4net;

namespace TaltetraClientSVC
{
    /// <summary>
    /// The agent's TCP connection to the server: every message is a 4-byte little-endian length and UTF-8 text
    /// (the framing the websocket proxy uses towards the same server). On connecting it proves the pre-shared key
    /// (AUTHENTICATE_L2 with its salt, the answer to CHALLENGE_L2) and sends ANNOUNCE. Reconnects until stopped.
    /// </summary>
    public class ServerLink
    {
        private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);
        private readonly string _host;
        private readonly int _port;
        private readonly string _preSharedKey;
        private readonly string _salt = Hex(Guid.NewGuid().ToByteArray().Concat(Guid.NewGuid().ToByteArray()).ToArray());
        private readonly object _sendLock = new object();
        private volatile bool _stopped;
        private TcpClient _client;
        private Thread _thread;

        public ServerLink(string host, int port, string preSharedKey = "")
        {
            _host = host;
            _port = port;
            _preSharedKey = preSharedKey;
        }

        public event Action<string> MessageReceived;

        public void Start()
        {
            _thread = new Thread(Run) { IsBackground = true, Name = "ServerLink" };
            _thread.Start();
        }

        public void Stop()
        {
            _stopped = true;
            _client?.Close();
        }

        public bool Send(string message)
        {
            var stream = _client?.Connected == true ? _client.GetStream() : null;
            if (stream == null) return false;
            var text = Encoding.UTF8.GetBytes(message);
            var frame = new byte[4 + text.Length];
            BitConverter.GetBytes(text.Length).CopyTo(frame, 0);
            text.CopyTo(frame, 4);
            try
            {
                lock (_sendLock) stream.Write(frame, 0, frame.Length);
                return true;
            }
            catch (Exception ex)
            {
                Log.Warn("Unable to send to server: " + ex.Message);
                return false;
            }
        }

        private void Run()
        {
            while (!_stopped)
            {
                try
                {
                    _client = new TcpClient(_host, _port);
                    Log.InfoFormat("Connected to server {0}:{1}", _host, _port);
                    var stream = _client.GetStream();
                    Send("AUTHENTICATE_L2\u0002" + _salt);
                    while (!_stopped)
                    {
                        var length = BitConverter.ToInt32(ReadExactly(stream, 4), 0);
                        if (length < 0) throw new InvalidDataException("Invalid message size " + length);
                        var message = Encoding.UTF8.GetString(ReadExactly(stream, length));
                        if (message.StartsWith("-1|CHALLENGE_L2\u0002"))
                            Send("RESPONSE_L2\u0002" + ChallengeResponse(_preSharedKey, _salt, message.Substring("-1|CHALLENGE_L2\u0002".Length)));
                        else if (message == "-1|SERVER_AUTH_L2\u0002OK")
                        {
                            Send("CLIENT_AUTH_L2\u0002OK");
                            Send("ANNOUNCE\u0002" + string.Join("\u0003", Environment.MachineName, Environment.UserName, "", "", Assembly.GetExecutingAssembly().GetName().Version));
                        }
                        else
                            MessageReceived?.Invoke(message);
                    }
                }
                catch (Exception ex)
                {
                    if (!_stopped) Log.Info("Server connection: " + ex.Message);
                }
                _client?.Close();
                if (!_stopped) Thread.Sleep(TimeSpan.FromSeconds(10));
            }
        }

        /// <summary>SHA-512 a thousand and one times over the nonce, the pre-shared data, "753f" and the salt.</summary>
        private static string ChallengeResponse(string preSharedKey, string salt, string nonce)
        {
            using (var sha = SHA512.Create())
            {
                var key = Encoding.ASCII.GetBytes(salt);
                var nonceBytes = Encoding.ASCII.GetBytes(nonce);
                var nonceHash = sha.ComputeHash(key.Concat(nonceBytes).ToArray());
                var preShared = Encoding.ASCII.GetBytes(Hex(sha.ComputeHash(Encoding.UTF8.GetBytes(preSharedKey).Concat(nonceHash).ToArray())));
                var hash = nonceBytes.Concat(preShared).Concat(Encoding.ASCII.GetBytes("753f")).Concat(key).ToArray();
                for (var i = 0; i <= 1000; i++) hash = sha.ComputeHash(hash);
                return Hex(hash);
            }
        }

        private static string Hex(byte[] bytes) => BitConverter.ToString(bytes).Replace("-", "").ToLowerInvariant();

        private static byte[] ReadExactly(Stream stream, int count)
        {
            var buffer = new byte[count];
            for (var read = 0; read < count;)
            {
                var n = stream.Read(buffer, read, count - read);
                if (n == 0) throw new EndOfStreamException("Server closed the connection");
                read += n;
            }
            return buffer;
        }
    }
}
