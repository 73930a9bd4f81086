/*
 * Pairs an area with a key to name one permission, serialized as JSON.
 */
using Taltetra.Service.Common.Models;
using Newtonsoft.Json;

namespace Taltetra.Service.Roles.Models
{
    public class PermissionModel
    {
        [JsonProperty("area")]
        public string Area;

        [JsonProperty("key")]
        public string Key;
    }
}
