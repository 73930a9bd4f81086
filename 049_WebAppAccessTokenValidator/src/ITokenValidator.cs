/*
 * Turns a raw token string into a claims principal for AccessTokenHandler.
 */
using System.Security.Claims;
using System.Threading.Tasks;

namespace WebAppAccessTokenValidator
{
    public interface ITokenValidator
    {
        Task<ClaimsPrincipal> Validate(string token);
    }
}
