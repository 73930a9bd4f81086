using System;
using System.Linq;
using System.Net.Sockets;
using System.Reflection;
using System.Threading;
using log4net;
using TaltetraCommon;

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
        private readonly string _salt = clsServerProtocol.Hex(Guid.NewGuid().ToByteArray().Concat(Guid.NewGuid().ToByteArray()).ToArray());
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
            var frame = clsServerProtocol.Frame(message);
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
                        var message = clsServerProtocol.ReadFrame(stream);
                        if (message.StartsWith("-1|CHALLENGE_L2\u0002"))
                            Send("RESPONSE_L2\u0002" + clsServerProtocol.ChallengeResponse(_preSharedKey, _salt, message.Substring("-1|CHALLENGE_L2\u0002".Length)));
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
    }
}
