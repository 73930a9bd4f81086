/*
 * Binds Type to the JSON property named "type".
 */
namespace EduPro.Client.WebRtc
{
    public class WebRtcHeader
    {
        [Newtonsoft.Json.JsonProperty("type")]
        public string Type { get; set; }
    }
}
