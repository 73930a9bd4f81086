/*
 * Declares the source of the domain suffix that user names are matched against.
 */
namespace ConnectionServiceClient
{
    public interface ICloudDomainSettingProvider
    {
        string Domain();
    }
}
