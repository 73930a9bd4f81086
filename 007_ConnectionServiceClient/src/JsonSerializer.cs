/*
 * Serializes any object to compact, unindented JSON text using Newtonsoft.Json.
 */
using Newtonsoft.Json;

namespace ConnectionServiceClient
{
    public class JsonSerializer : ISerializer
    {
        public string SerializeObject(object o)
        {
            return JsonConvert.SerializeObject(o, Formatting.None);
        }
    }
}
