using System.Configuration;

namespace Utilities
{
    public class ServerUrl
    {
        /// <summary>
        /// Returns the URL of the Licensing server
        /// </summary>
        public static string LicenceServerUrl()
        {
            return ConfigurationManager.AppSettings["LicencingServiceWebAPIURL"];
        }
    }
}
