/*
 * Wraps a connected TcpClient and its network stream, and passes reads and writes straight to that
 * stream.
 */
using System.Net.Sockets;
using EduPro.Client.RemoteControl;

namespace Client.CloudBroadcast
{
    public class BroadcastReceiver : IBroadcastReceiver
    {
        private readonly System.IO.Stream _stream;
        private readonly TcpClient _client;

        public BroadcastReceiver(TcpClient client) {
            _client = client;
            _stream = client.GetStream();
        }

        public bool GetAllTheBytes(int bytesToRead, byte[] messageBuffer)
        {
            return _stream.GetAllTheBytes(bytesToRead, messageBuffer);
        }

        public void Write(byte[] buffer, int offset, int count)
        {
            _stream.Write(buffer, offset, count);
        }

        public void Close()
        {
            // The stream is closed before the client, and any exception from either is swallowed,
            // so calling Close on a connection that is already closed does not throw.
            try {
                _stream.Close();
                _client.Close();
            }
            catch (System.Exception) { }
        }
    }
}
