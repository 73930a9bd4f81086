using Newtonsoft.Json.Linq;

namespace MsmProfiles
{
    public class SettingsGroupContext
    {
        public ProfileSettings SettingsGroup;
        public JObject Metadata;
    }
}
