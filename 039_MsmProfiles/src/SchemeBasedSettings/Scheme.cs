using System.Collections.Generic;

namespace MsmProfiles.SchemeBasedSettings
{
    public class Scheme
    {
        public List<SchemeGroup> Groups;
    }
}
