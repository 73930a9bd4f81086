// Stand-in for the ActiveX remote-screen viewer AxNRControlViewerLib.AxRViewer (a COM control no
// registry serves). It keeps the viewer's settings and does the connection part for real: Connect
// opens a TCP connection to the broadcasting computer's address and port, Connected reports it,
// Break closes it, and a connection closed by the other side raises OnBreak. It draws no remote
// screen; RemoteScreenWidth/Height stay 0 and OnResolutionChange is not raised.
using System;
using System.ComponentModel;
using System.Net.Sockets;
using System.Threading;
using System.Windows.Forms;

namespace AxNRControlViewerLib
{
    public class AxRViewer : Control, ISupportInitialize
    {
        private TcpClient _client;

        public event EventHandler OnConnected;
        public event EventHandler OnBreak;
        public event EventHandler OnResolutionChange;

        public string License { get; set; }
        public bool Stretch { get; set; }
        public bool Tracked { get; set; }
        public bool SupportDropFiles { get; set; }
        public bool Operable { get; set; }
        public bool NeverShowScrollBar { get; set; }
        public int RemoteScreenWidth { get; private set; }
        public int RemoteScreenHeight { get; private set; }
        public AxHost.State OcxState { get; set; }

        public bool Connected => _client != null && _client.Connected;

        public void BeginInit() { }
        public void EndInit() { }

        /// <summary>Connects to host:port within 5 seconds; true when connected.</summary>
        public bool Connect(string host, int port, string securityMode, string resHost, string password)
        {
            var client = new TcpClient();
            try
            {
                if (!client.ConnectAsync(host, port).Wait(5000) || !client.Connected)
                {
                    client.Close();
                    return false;
                }
            }
            catch (Exception)
            {
                client.Close();
                return false;
            }
            _client = client;
            var reader = new Thread(() => WatchConnection(client)) { IsBackground = true };
            reader.Start();
            Raise(OnConnected);
            return true;
        }

        public void Break()
        {
            var client = _client;
            _client = null;
            client?.Close();
        }

        private void WatchConnection(TcpClient client)
        {
            var buffer = new byte[4096];
            try
            {
                var stream = client.GetStream();
                while (stream.Read(buffer, 0, buffer.Length) > 0) { }
            }
            catch (Exception) { }
            client.Close();
            if (_client == client) _client = null;
            Raise(OnBreak);
        }

        private void Raise(EventHandler handler)
        {
            if (handler == null) return;
            if (IsHandleCreated && InvokeRequired) BeginInvoke(handler, this, EventArgs.Empty);
            else handler(this, EventArgs.Empty);
        }
    }
}
