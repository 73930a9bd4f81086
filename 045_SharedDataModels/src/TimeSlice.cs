/*
 * Time-of-day bounds kept as raw strings, with no parsing here.
 */
using Newtonsoft.Json;

namespace SharedDataModels
{
    public class TimeSlice
    {
        [JsonProperty("from")]
        public string From;

        [JsonProperty("to")]
        public string To;
    }
}
