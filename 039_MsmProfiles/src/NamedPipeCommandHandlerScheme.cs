using System.Collections.Generic;

namespace MsmProfiles
{
    public class NamedPipeCommandHandlerScheme
    {
        public string NamedPipeCommand { get; set; }
        public int NamedPipeArgumentCount { get; set; }
        public IEnumerable<ProfileSettingScheme> NamedPipeArgumentMapping { get; set; }
    }
}
