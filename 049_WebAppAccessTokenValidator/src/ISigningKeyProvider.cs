/*
 * Supplies signing keys; TokenValidator calls GetSigningKeys first and GenerateSigningKeys after a
 * validation failure.
 */
using System.Collections.Generic;
using System.Threading.Tasks;
using Microsoft.IdentityModel.Tokens;

namespace WebAppAccessTokenValidator
{
    public interface ISigningKeyProvider
    {
        Task<IEnumerable<SecurityKey>> GetSigningKeys();
        Task<IEnumerable<SecurityKey>> GenerateSigningKeys();
    }
}
