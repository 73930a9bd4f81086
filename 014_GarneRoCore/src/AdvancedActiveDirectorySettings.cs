/*
 * Holds the settings for reaching Active Directory: a connection string and a DirectoryServices
 * authentication type. They default to an empty string and None.
 */
using System.DirectoryServices;

namespace GarneRo.Core
{
    public class AdvancedActiveDirectorySettings
    {
        public AdvancedActiveDirectorySettings()
        {
            ConnectionString = "";
            AuthenticationType = AuthenticationTypes.None;
        }

        public AuthenticationTypes AuthenticationType { get; set; }

        public string ConnectionString { get; set; }
    }
}
