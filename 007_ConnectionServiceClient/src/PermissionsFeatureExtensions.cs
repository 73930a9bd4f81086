/*
 * Registers the permissions services and their actor with the device host, but only when the
 * Permissions toggle is on; otherwise the collection is returned unchanged.
 */
using ApplicationDataDLL;
using Taltetra.Device.Client.Actors;
using Microsoft.Extensions.DependencyInjection;
using ConnectionServiceClient.Receivers;

namespace ConnectionServiceClient
{
    public static class PermissionsFeatureExtensions
    {
        public static IServiceCollection AddPermissions(this IServiceCollection serviceCollection,
            Configuration configuration, IClsConsoleAccessRights consoleAccessRights, clsApplicationData applicationData)
        {
            if (!configuration.Toggles.Permissions)
            {
                return serviceCollection;
            }

            return serviceCollection
                .AddSingleton<IProcessQueueWatchDogFactory, ProcessQueueWatchDogFactory>()
                .AddSingleton<IPermissionsStateReceiver, PermissionsStateReceiver>()
                .AddTransient<IAccessRightsComparatorFactory, AccessRightsComparatorFactory>()
                .AddTransient<IAccessRightsFactory, AccessRightsFactory>()
                .AddSingleton<ICloudDomainSettingProvider, CloudDomainSettingProvider>()
                .AddSingleton(applicationData)
                .AddSingleton(consoleAccessRights)
                .AddSingleton<PermissionsToAccessRightActionsMappingStore>()
                .AddSingleton<IPermissionsToAccessRightActionsMappingProvider>(x => x.GetRequiredService<PermissionsToAccessRightActionsMappingStore>())
                .AddSingleton<IPermissionsToAccessRightActionsMappingStore>(x => x.GetRequiredService<PermissionsToAccessRightActionsMappingStore>())
                .AddTransient<IPermissionsToAccessRightActionsMapper, PermissionsToAccessRightActionsMapper>()
                .AddTransient<IPermissionsStateTransformer, PermissionsStateTransformer>()
                .AddSingleton<IActor, PermissionsStateActor>();
        }
    }
}
