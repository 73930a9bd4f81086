/*
 * A licence key and current version number, serialized as licenceKey and currentVersion.
 */
using Newtonsoft.Json;

namespace DownloadService.RequestModel.Models
{
    public class VersionCheckRequestModel
    {
        [JsonProperty("licenceKey", Required = Required.AllowNull)]
        [System.ComponentModel.DataAnnotations.Required]
        public string LicenceKey{ get; set; }

        /// <summary>
        /// Not marked as required, so a missing value reads as 0.
        /// </summary>
        [JsonProperty("currentVersion")]
        public int CurrentVersion { get; set; }
    }
}
