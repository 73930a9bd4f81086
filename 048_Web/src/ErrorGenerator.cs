/*
 * Builds the failure envelope, with success false and a message, that controllers pair with error
 * status codes.
 */
using Newtonsoft.Json.Linq;

namespace Web
{
    public static class ErrorGenerator
    {
        public static JObject Generate(string message = "Server error occured")
        {
            return new JObject { { "success", false }, { "message", message } };
        }
    }
}
