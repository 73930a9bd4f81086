using System.Collections.Generic;
using Newtonsoft.Json;
// ReSharper disable InconsistentNaming

namespace MsmProfiles
{
    public class Profile
    {
        [JsonProperty("id")] public string Id { get; set; }
        [JsonProperty("name")] public string Name { get; set; }
        [JsonProperty("settings")] public IEnumerable<ProfileSettings> Settings { get; set; }
    }
}
