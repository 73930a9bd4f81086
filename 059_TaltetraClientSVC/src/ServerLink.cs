using System;
using System.IO;
using System.Net.Sockets;
using System.Reflection;
using System.Text;
using System.Threading;
using log4net;

namespace TaltetraClientSVC
{
    /// <summary>
    /// The agent's TCP connection to the server: every message is a 4-byte little-endian length and UTF-8 text
    /// (the framing the websocket proxy uses towards the same server). Reconnects until stopped.
    /// </summary>
    public class ServerLink
    {
        private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);
        private readonly string _host;
        private readonly int _port;
        private readonly object _sendLock = new object();
        private volatile bool _stopped;
        private TcpClient _client;
        private Thread _thread;

        public ServerLink(string host, int port)
        {
            _host = host;
            _port = port;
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
                    while (!_stopped)
                    {
                        var length = BitConverter.ToInt32(ReadExactly(stream, 4), 0);
                        if (length < 0) throw new InvalidDataException("Invalid message size " + length);
                        MessageReceived?.Invoke(Encoding.UTF8.GetString(ReadExactly(stream, length)));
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
