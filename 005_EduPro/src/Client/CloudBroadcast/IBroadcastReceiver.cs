using System.Net.Sockets;

namespace Client.CloudBroadcast
{
    public interface IBroadcastReceiver
    {
        void Close();

        bool GetAllTheBytes(int bytesToRead, byte[] messageBuffer);

        void Write(byte[] buffer, int offset, int count);
    }
}
