namespace MsmProfiles
{
    public interface ISettingsRetriever
    {
        object GetSetting(string identifier);
    }
}
