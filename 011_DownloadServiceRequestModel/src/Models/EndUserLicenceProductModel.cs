/*
 * One licensed product: its names, licence type, optional expiry date, seat count, properties and
 * modules, listed under EndUserLicenceModel.Products.
 */
using System;
using System.Collections.Generic;
using DownloadService.RequestModel.Client.Helper;
using Newtonsoft.Json;

namespace DownloadService.RequestModel.Models
{
    /// <summary>
    /// The string argument of JsonObject sets the Id, unlike the Title set on the feature and
    /// module models.
    /// </summary>
    [JsonObject("product")]
    public class EndUserLicenceProductModel
    {
        [JsonProperty("name", Required = Required.AllowNull)]
        public string Name { get; set; }

        [JsonProperty("internalKey", Required = Required.AllowNull)]
        public string InternalKey { get; set; }

        [JsonProperty("licenceType", Required = Required.AllowNull)]
        public string LicenceType { get; set; }

        [JsonProperty("expirationDate", NullValueHandling = NullValueHandling.Ignore)]
        public DateTime? ExpirationDate { get; set; }

        /// <summary>
        /// The key must be present; a JSON null cannot be stored in an int, so Json.NET raises an
        /// error for it.
        /// </summary>
        [JsonProperty("seats", Required = Required.AllowNull)]
        public int Seats { get; set; }

        [JsonProperty("properties", NullValueHandling = NullValueHandling.Ignore)]
        public Dictionary<string, string> Properties { get; set; }

        [JsonProperty("modules", NullValueHandling = NullValueHandling.Ignore)]
        public IEnumerable<EndUserLicenceModuleModel> Modules { get; set; }
    }

}
