namespace ServerApp.Clever.Settings
{
    public class SisAccessRightsSettings
    {
        public bool BasicConsoleOnly;
        public FineGrainedAccessRightsSettings FineGrainedSettings;

        public SisAccessRightsSettings()
        {
            FineGrainedSettings = new FineGrainedAccessRightsSettings();
            BasicConsoleOnly = false;
        }
    }
}
