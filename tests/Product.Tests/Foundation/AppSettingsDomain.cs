using System;
using System.IO;

namespace Product.Tests.Foundation
{
    // Runs a callback in a fresh AppDomain whose configuration file holds the given appSettings.
    internal static class AppSettingsDomain
    {
        public static object Run(string appSettingsXml, CrossAppDomainDelegate callback)
        {
            var config = Path.Combine(Path.GetTempPath(), Guid.NewGuid() + ".config");
            File.WriteAllText(config, "<?xml version=\"1.0\"?><configuration><appSettings>" + appSettingsXml + "</appSettings></configuration>");
            var setup = new AppDomainSetup { ApplicationBase = AppDomain.CurrentDomain.BaseDirectory, ConfigurationFile = config };
            var domain = AppDomain.CreateDomain("appSettings", null, setup);
            try
            {
                domain.DoCallBack(callback);
                return domain.GetData("result");
            }
            finally
            {
                AppDomain.Unload(domain);
                File.Delete(config);
            }
        }
    }
}
