/*
 * Blocking TCP calls used by the console link. Receive takes its buffer by reference, sized by the
 * caller to the number of bytes wanted.
 */
namespace NorraTor.Comms.Tcp
{
    internal interface ITcpClient
    {
        void Connect(string ip, int port);
        void Disconnect();
        void Send(byte[] data);
        void Receive(ref byte[] buffer);
    }
}
