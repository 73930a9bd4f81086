/*
 * Log capture record sent to the web client under camel-case JSON names. LogsService fills it from
 * the data source, turning the type, severity and status enums into their names and the time into
 * a string.
 */
using Newtonsoft.Json;

namespace Web.Models
{
    public class Capture
    {
        [JsonProperty("id")]
        public long Id { get; set; }
        [JsonProperty("host")]
        public string Host { get; set; }
        [JsonProperty("user")]
        public string User { get; set; }
        [JsonProperty("type")]
        public string Type { get; set; }
        /// <summary>
        /// Nullable, so a capture can lack a screenshot or a recording; these fields hold numbers,
        /// not the media.
        /// </summary>
        [JsonProperty("screenshot")]
        public long? Screenshot { get; set; }
        [JsonProperty("recording")]
        public long? Recording { get; set; }
        [JsonProperty("severity")]
        public string Severity { get; set; }
        [JsonProperty("notes")]
        public string Notes { get; set; }
        [JsonProperty("status")]
        public string Status { get; set; }
        [JsonProperty("term")]
        public string Term { get; set; }
        [JsonProperty("policy")]
        public string Policy { get; set; }
        [JsonProperty("definition")]
        public string Definition { get; set; }
        [JsonProperty("commonId")]
        public long CommonId { get; set; }
        /// <summary>
        /// Set by LogsService with the "s" format, a sortable date-time string with no time zone.
        /// </summary>
        [JsonProperty("time")]
        public string Time { get; set; }
    }
}
