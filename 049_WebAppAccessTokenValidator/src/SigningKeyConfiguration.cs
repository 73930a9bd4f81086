using Microsoft.Extensions.Configuration;

namespace WebAppAccessTokenValidator
{
    public class SigningKeyConfiguration
    {
        /// <summary>
        ///     This is where to get public keys to validate token signatures
        /// </summary>
        public readonly string MetadataAddress;

        public SigningKeyConfiguration(IConfiguration config)
        {
            MetadataAddress = config["SigningKey:MetadataAddress"];
        }
    }
}
