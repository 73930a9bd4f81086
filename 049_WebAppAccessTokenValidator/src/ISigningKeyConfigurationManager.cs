/*
 * Abstracts fetching the OpenID Connect configuration, including signing keys, from a metadata
 * address.
 */
using System.Threading.Tasks;
using Microsoft.IdentityModel.Protocols.OpenIdConnect;

namespace WebAppAccessTokenValidator
{
    public interface ISigningKeyConfigurationManager
    {
        Task<OpenIdConnectConfiguration> GetConfigurationAsync(string metadataAddress);
    }
}
