namespace MsmProfiles
{
    public class SettingsHandlerResult
    {
        public bool Success { get; set; }
        public string Description { get; set; }
    }
}
