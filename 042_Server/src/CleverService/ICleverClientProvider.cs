/*
 * Contract for creating a Clever API client from an access token.
 */
using Clever;

namespace Server.CleverService
{
    public interface ICleverClientProvider
    {
        ICleverClient BuildClient(string token);
    }
}
