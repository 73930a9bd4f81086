/*
 * Caches the OpenID Connect configuration fetched from the configured metadata address and serves
 * its signing keys. GetSigningKeys fetches only when nothing is cached or the cached key set is
 * empty. GenerateSigningKeys always fetches and replaces the cache.
 */
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Microsoft.IdentityModel.Protocols.OpenIdConnect;
using Microsoft.IdentityModel.Tokens;

namespace WebAppAccessTokenValidator
{
    public class SigningKeyProvider : ISigningKeyProvider
    {
        private readonly SigningKeyConfiguration _signingKeyConfig;
        private readonly ISigningKeyConfigurationManager _configurationManager;
        /// <summary>
        /// Null until the first fetch, and each GenerateSigningKeys call replaces it.
        /// </summary>
        private OpenIdConnectConfiguration _openIdConnectConfiguration;

        public SigningKeyProvider(SigningKeyConfiguration signingKeyConfig, ISigningKeyConfigurationManager configurationManager)
        {
            _signingKeyConfig = signingKeyConfig;
            _configurationManager = configurationManager;
        }

        public async Task<IEnumerable<SecurityKey>> GetSigningKeys()
        {
            if (_openIdConnectConfiguration?.SigningKeys == null || !_openIdConnectConfiguration.SigningKeys.Any()) return await GenerateSigningKeys();
            return _openIdConnectConfiguration.SigningKeys;
        }

        public async Task<IEnumerable<SecurityKey>> GenerateSigningKeys()
        {
            // If the fetch throws, the assignment never happens and the earlier cached
            // configuration stays.
            _openIdConnectConfiguration = await _configurationManager.GetConfigurationAsync(_signingKeyConfig.MetadataAddress);
            return _openIdConnectConfiguration.SigningKeys;
        }
    }
}
