using System.Collections.Generic;

namespace MsmProfiles.SchemeBasedSettings
{
    public class SchemeGroup
    {
        public string Name;
        public List<SchemeItem> Items;
    }
}
