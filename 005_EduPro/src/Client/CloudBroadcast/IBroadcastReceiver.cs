using System.Net.Sockets;

namespace Client.CloudBroadcast
{
    public interface IBroadcastReceiver
    {
        void Close();

        bool GetAllTheBytes(int bytesToRead, byte[] messageBuffer);

        void Write(byte[] buffer, int offset, int count);
    }

    public class BroadcastReceiver : IBroadcastReceiver
    {
        private readonly TcpClient _client;

        public BroadcastReceiver(TcpClient client)
        {
            _client = client;
        }

        public void Close()
        {
            _client.Close();
        }

        bool IBroadcastReceiver.GetAllTheBytes(int bytesToRead, byte[] messageBuffer)
        {
            return _client.GetStream().GetAllTheBytes(bytesToRead, messageBuffer);
        }

        public void Write(byte[] buffer, int offset, int count)
        {
            var stream = _client.GetStream();
            stream.Write(buffer, offset, count);
            stream.Flush();
        }
    }
}
