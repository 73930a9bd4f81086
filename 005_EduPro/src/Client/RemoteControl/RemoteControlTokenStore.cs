using System.Collections.Concurrent;

namespace Client.RemoteControl
{
    public class RemoteControlTokenStore : IRemoteControlTokenStore
    {
        private readonly ConcurrentDictionary<string, RemoteControlAuthorize> _tokens = new ConcurrentDictionary<string, RemoteControlAuthorize>();

        public RemoteControlAuthorize CurrentStatus(string token)
        {
            return token != null && _tokens.TryGetValue(token, out var status) ? status : RemoteControlAuthorize.Unknown;
        }

        public void StoreToken(string token, RemoteControlAuthorize status)
        {
            if (token != null)
            {
                _tokens[token] = status;
            }
        }
    }
}
