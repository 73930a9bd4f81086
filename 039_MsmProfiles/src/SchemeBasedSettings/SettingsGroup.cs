using System.Collections.Generic;
using Newtonsoft.Json;

namespace MsmProfiles.SchemeBasedSettings
{
    public class SettingsGroup
    {
        [JsonProperty("name")] public string Name;
        [JsonProperty("items")] public List<SettingsItem> Items;
    }
}
