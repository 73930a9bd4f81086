namespace MsmProfiles
{
    public interface ISettingsMappings
    {
    }
}
