/*
 * A JSON shape for a capture tagged with where it came from: a nested Origin object plus the
 * capture's own fields under camelCase names. Type, severity and status travel as ints rather than
 * the enums used by Models.Capture.
 */
using System;
using Newtonsoft.Json;

namespace Data.Models
{
    public class CaptureWithOrigin
    {
        /// <summary>
        /// Serializes as a nested object under "origin".
        /// </summary>
        [JsonProperty("origin")]
        public ModelOrigin Origin { get; set; }

        /// <summary>
        /// Id and CommonId are int here, while Models.Capture holds them as long.
        /// </summary>
        [JsonProperty("id")]
        public int Id { get; set; }

        [JsonProperty("dateOfRecord")]
        public DateTime DateOfRecord { get; set; }

        /// <summary>
        /// The property Hostname maps to the JSON name "hostName", with a capital N.
        /// </summary>
        [JsonProperty("hostName")]
        public string Hostname { get; set; }

        [JsonProperty("user")]
        public string User { get; set; }

        [JsonProperty("violationType")]
        public int ViolationType { get; set; }

        [JsonProperty("reason")]
        public string Reason { get; set; }

        [JsonProperty("screenshotHash")]
        public string ScreenshotHash { get; set; }

        [JsonProperty("screenshotLocation")]
        public string ScreenshotLocation { get; set; }

        [JsonProperty("videoLocation")]
        public string VideoLocation { get; set; }
        
        [JsonProperty("severity")]
        public int Severity { get; set; }

        [JsonProperty("notes")]
        public string Notes { get; set; }

        [JsonProperty("violationStatus")]
        public int ViolationStatus { get; set; }

        [JsonProperty("trigger")]
        public string Trigger { get; set; }

        [JsonProperty("policyName")]
        public string PolicyName { get; set; }

        [JsonProperty("definition")]
        public string Definition { get; set; }

        [JsonProperty("commonId")]
        public int CommonId { get; set; }
    }
}
