using Newtonsoft.Json;
using System.IO;
using System.Reflection;
using log4net;

namespace Client.CADAccess
{
    public class CadAccessBlockerConfigurationProvider
    {
        private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);
        const string ConfigFile = "CadAccess.dat";

        public static CadAccessBlockerConfiguration Config()
        {
            if (File.Exists(ConfigFile))
            {
                try
                {
                    return JsonConvert.DeserializeObject<CadAccessBlockerConfiguration>(File.ReadAllText(ConfigFile));
                }
                catch (System.Exception e)
                {
                    Log.Info("CadAccessBlockerConfigurationProvider: Error reading config: ", e);
                }
            }

            return JsonConvert.DeserializeObject<CadAccessBlockerConfiguration>("{}");
        }
    }
}
