using System.Collections.Generic;
using Newtonsoft.Json;
// ReSharper disable InconsistentNaming

namespace MsmProfiles
{
    public class ProfileSetting
    {
        [JsonProperty("name")] public string Name { get; set; }
        [JsonProperty("value")] public object Value { get; set; }
        [JsonProperty("locked")] public bool Locked { get; set; }
    }

    public class ProfileSettings
    {
        [JsonProperty("name")] public string Name;
        [JsonProperty("settings")] public IEnumerable<ProfileSetting> Settings { get; set; }
    }
}
