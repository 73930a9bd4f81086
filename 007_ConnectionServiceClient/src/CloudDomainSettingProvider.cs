/*
 * Gives the console access-rights domain by reading it from the cloud configuration within the
 * application data passed to the constructor.
 */
using ApplicationDataDLL;

namespace ConnectionServiceClient
{
    public class CloudDomainSettingProvider: ICloudDomainSettingProvider
    {
        private clsApplicationData ApplicationData { get; }

        public CloudDomainSettingProvider(clsApplicationData applicationData) => ApplicationData = applicationData;

        public string Domain()
        {
            // Read on every call, not cached when the provider is built.
            return ApplicationData.TaltetraSettings.CloudConfiguration.ConsoleAccessRightsDomain;
        }
    }
}
