/*
 * Builds a Clever client from a token, passing null as the second constructor argument.
 */
using Clever;

namespace Server.CleverService
{
    public class CleverClientProvider : ICleverClientProvider
    {
        ICleverClient ICleverClientProvider.BuildClient(string token)
        {
            return new CleverClient(token, null);
        }
    }
}
