/*
 * Returns the server application's display version string.
 */
using CyviVik;

namespace Web.Services
{
    public class VersionService : IVersionService
    {
        public string GetVersion()
        {
            return TaltetraServerInstance.TaltetraServer.ApplicationData.ApplicationVersionForDisplay;
        }
    }
}
