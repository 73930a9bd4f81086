using System.IO;
using System.Net.Sockets;

namespace NorraTor.Comms.Tcp
{
    internal class TcpClient : ITcpClient
    {
        private System.Net.Sockets.TcpClient _client;
        private NetworkStream _stream;

        public void Connect(string ip, int port)
        {
            _client = new System.Net.Sockets.TcpClient();
            _client.Connect(ip, port);
            _stream = _client.GetStream();
        }

        public void Disconnect()
        {
            _stream?.Close();
            _client?.Close();
        }

        public void Send(byte[] data)
        {
            _stream.Write(data, 0, data.Length);
        }

        public void Receive(ref byte[] buffer)
        {
            var offset = 0;
            while (offset < buffer.Length)
            {
                var read = _stream.Read(buffer, offset, buffer.Length - offset);
                if (read == 0)
                {
                    throw new IOException("Connection closed by the console.");
                }
                offset += read;
            }
        }
    }
}
