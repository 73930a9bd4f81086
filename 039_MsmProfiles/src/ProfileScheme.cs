using System.Collections.Generic;

namespace MsmProfiles
{
    public class ProfileScheme
    {
        public int SchemeVersion { get; set; }
        public Dictionary<string, HandlerScheme> SettingsGroupHandlers { get; set; }
    }

    public class ProfileSettingScheme
    {
        public string ProfileSettingName { get; set; }
        public string TaltetraSettingsPropertyChain { get; set; }
        public int NamedPipeArgumentPosition { get; set; }
    }
}
