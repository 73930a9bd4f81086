/*
 * Deserialises JSON text into T with Json.NET's default settings.
 */
using Newtonsoft.Json;

namespace Server
{
    public static class JsonDeserialise
    {
        public static T ToObject<T>(string json)
        {
            return JsonConvert.DeserializeObject<T>(json);
        }
    }
}
