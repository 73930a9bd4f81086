/*
 * Licence state of one product line as ProductService reports it: a name, a licensed flag and an
 * expiry date.
 */
using System;
using Newtonsoft.Json;

namespace Web.Models
{
    public class Product
    {
        [JsonProperty("name")]
        public string Name { get; set; }

        [JsonProperty("licenced")]
        public bool Licenced { get; set; }

        [JsonProperty("expiryDate")]
        public DateTime ExpiryDate { get; set; }
    }
}
