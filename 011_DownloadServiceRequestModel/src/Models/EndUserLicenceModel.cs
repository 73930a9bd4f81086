/*
 * The licence returned by a check-in: its key, an optional expiry date, free-form properties and
 * the licensed products.
 */
using System;
using System.Collections.Generic;
using Newtonsoft.Json;
using DownloadService.RequestModel.Client.Helper;

namespace DownloadService.RequestModel.Models
{
    /// <summary>
    /// Model representing end user licence structure
    /// </summary>
    public class EndUserLicenceModel
    {
        [JsonProperty("licenceKey")]
        public string LicenceKey { get; set; }

        /// <summary>
        /// Nullable, so a licence without an expirationDate keeps null instead of
        /// DateTime.MinValue.
        /// </summary>
        [JsonProperty("expirationDate", NullValueHandling = NullValueHandling.Ignore)]
        public DateTime? ExpirationDate { get; set; }

        /// <summary>
        /// DownloadClient reads the ServerCertificate entry from this dictionary and returns an
        /// empty string when the entry is absent.
        /// </summary>
        [JsonProperty("properties", NullValueHandling = NullValueHandling.Ignore)]
        public Dictionary<string, string> Properties { get; set; }

        [JsonProperty("products", NullValueHandling = NullValueHandling.Ignore)]
        public IEnumerable<EndUserLicenceProductModel> Products { get; set; }
    }

}
