/*
 * Exposes a remote control message's contents as a raw byte array.
 */
namespace EduPro.Client.RemoteControl
{
    public interface IRemoteControlMessage
    {
        byte[] Payload { get; }
    }
}
