/*
 * Declares a store that is initialised with a token and returns the current token asynchronously.
 */
using System.Threading.Tasks;

namespace Taltetra.Service.Common.Token
{
    public interface ITokenStore
    {
        void InitialiseToken(string token);
        Task<string> GetCurrentToken();
    }
}
