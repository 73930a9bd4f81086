/*
 * An immutable holder for an OAuth client id and secret, read by the request model builders and by
 * the token client.
 */
namespace DownloadService.RequestModel.Configuration
{
    public class OAuthConfig
    {
        private readonly string clientId;
        private readonly string clientSecret;
        
        public OAuthConfig(string id, string secret)
        {
            clientId = id;
            clientSecret = secret;
        }

        public string ClientId
        {
            get { return clientId; }
        }

        public string ClientSecret
        {
            get { return clientSecret; }
        }
    }
}
