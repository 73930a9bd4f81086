namespace MsmProfiles.SchemeBasedSettings
{
    public class SchemeItem
    {
        public string Name;
        public string PropertyPath;
    }
}
