/*
 * Holds a capture id, serialised by Json.NET under "id".
 */
using Newtonsoft.Json;

namespace Server.Services
{
    public class CaptureModel
    {
        [JsonProperty("id")] public string Id;
    }
}
