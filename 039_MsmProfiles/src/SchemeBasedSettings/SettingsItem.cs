using Newtonsoft.Json;

namespace MsmProfiles.SchemeBasedSettings
{
    public class SettingsItem
    {
        [JsonProperty("name")] public string Name;
        [JsonProperty("value")] public object Value;
    }
}
