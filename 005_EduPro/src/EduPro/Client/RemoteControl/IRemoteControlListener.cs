/*
 * Exposes the local relay IP and port, both as strings. It stores an AES key for an incoming
 * connection id and sets thumbnail width and height for a connection.
 */
namespace EduPro.Client.RemoteControl
{
    public interface IRemoteControlListener 
    {
        string LocalRelayIp { get; }
        string LocalRelayPort { get; }
        void StoreKeyForIncomingConnection(string connectionId, AesKey key);
        void SetThumbnailSizeForConnection(string connectionId, int width, int height);
    }
}
