using System.Threading;
using System.Threading.Tasks;
using Microsoft.IdentityModel.Protocols;
using Microsoft.IdentityModel.Protocols.OpenIdConnect;

namespace WebAppAccessTokenValidator
{
    /// <summary>
    ///     Calls out to the metadataAddress for information on how to validate the tokens
    /// </summary>
    public class SigningKeyConfigurationManager : ISigningKeyConfigurationManager
    {
        /// <summary>
        ///     Gets the config
        /// </summary>
        /// <returns>Configuration <see cref="Task"/>that returns when the operation has completed.</returns>
        public async Task<OpenIdConnectConfiguration> GetConfigurationAsync(string metadataAddress)
        {
            var configManager = new ConfigurationManager<OpenIdConnectConfiguration>(metadataAddress, new OpenIdConnectConfigurationRetriever());
            return await configManager.GetConfigurationAsync(CancellationToken.None);
        }
    }
}
