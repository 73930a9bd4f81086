/*
 * The licence key and web check properties sent with check-ins and file requests, serialized as
 * licenceKey and properties.
 */
using System.Collections.Generic;
using Newtonsoft.Json;
using DownloadService.RequestModel.Client.Helper;

namespace DownloadService.RequestModel.Models
{
    public class CheckinLicenceRequestModel
    {
        /// <summary>
        /// Required.AllowNull makes Json.NET require the key when deserializing while accepting
        /// null as its value.
        /// </summary>
        [JsonProperty("licenceKey", Required = Required.AllowNull)]
        [System.ComponentModel.DataAnnotations.Required]
        public string LicenceKey { get; set; }

        [JsonProperty("properties")]
        [System.ComponentModel.DataAnnotations.Required]
        public Dictionary<string, string> Properties { get; set; }
    }
}
