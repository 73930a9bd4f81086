/*
 * Wraps a payload as {success: true, data: ...} for the controllers' success replies.
 */
using Newtonsoft.Json.Linq;

namespace Web
{
    public static class ResponseGenerator
    {
        public static JObject Generate(JObject obj)
        {
            return new JObject { { "success", true }, { "data", obj } };
        }
    }
}
