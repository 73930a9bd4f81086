/*
 * Defines a three-state authorisation result and a store that records that result against a token
 * string and looks it up again.
 */
namespace Client.RemoteControl
{
    public enum RemoteControlAuthorize
    {
        Allowed,
        NotAllowed, 
        Unknown
    }

    public interface IRemoteControlTokenStore
    {
        RemoteControlAuthorize CurrentStatus(string token);

        void StoreToken(string token, RemoteControlAuthorize status);
    }
}
