/*
 * Bundles what a client reports in one ping: its upper-cased computer name, user name, optional
 * session text and client version. It also carries six digest strings named for groups, policies,
 * settings, licence, software licensing and managed policies. All values are fixed once they are
 * constructed.
 */
namespace WebsocketProxy.DTO
{
    public class Ping1
    {
        public string ComputerNameUpperCase { get; }
        public string UserName { get; }
        /// <summary>
        /// Only SessionInformation is declared nullable, so readers of a Ping1 must allow for it
        /// being absent.
        /// </summary>
        public string? SessionInformation { get; }
        public string ClientVersion { get; }
        public string GroupsMD5 { get; }
        public string PoliciesMD5 { get; }
        public string SettingsMD5 { get; }
        public string LicenceMD5 { get; }
        public string SoftwareLicencingMD5 { get; }
        public string ManagedPoliciesMD5 { get; }

        public Ping1(string computerNameUpperCase, string userName, string sessionInformation, string clientVersion, string groupsMD5,
            string policiesMD5, string settingsMD5, string licenceMD5, string softwareLicencingMD5, string managedPoliciesMD5)
        {
            ComputerNameUpperCase = computerNameUpperCase;
            UserName = userName;
            SessionInformation = sessionInformation;
            ClientVersion = clientVersion;
            GroupsMD5 = groupsMD5;
            PoliciesMD5 = policiesMD5;
            SettingsMD5 = settingsMD5;
            LicenceMD5 = licenceMD5;
            SoftwareLicencingMD5 = softwareLicencingMD5;
            ManagedPoliciesMD5 = managedPoliciesMD5;
        }
    }
}
