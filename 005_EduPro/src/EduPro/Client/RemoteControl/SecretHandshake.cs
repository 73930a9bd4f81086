/*
 * Runs the native handshake on the client's socket handle with the session's AES key and IV bytes.
 */
namespace EduPro.Client.RemoteControl
{
    public class SecretHandshake
    {
        public virtual void Shake(IRemoteControlClient client, IDesktopSession session)
        {
            EduPro.Client.RemoteControl.RemoteControl.RSDoSecretHandshake(client.Handle, session.AesKey.Key.AsBytes, session.AesKey.InitVector.AsBytes);
        }
    }
}
