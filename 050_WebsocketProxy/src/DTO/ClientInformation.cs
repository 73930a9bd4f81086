/*
 * Carries descriptive text about one client, from host name and version to login time, domain,
 * public IP and full name, all filled by a single constructor.
 */
namespace WebsocketProxy.DTO
{
    public class ClientInformation
    {
        /// <summary>
        /// User is the only property with a public setter, so it alone can change after
        /// construction.
        /// </summary>
        public string User { get; set; }
        public string Host { get; }
        public string Version { get; }
        public string OS { get; }
        public string LoginTime { get; }
        public string DomainName { get; }
        public string PublicIP { get; }
        public string FullName { get; }

        public ClientInformation(string user, string host, string version, string os, string loginTime, string domainName, string publicIP, string fullName)
        {
            User = user;
            Host = host;
            Version = version;
            OS = os;
            LoginTime = loginTime;
            DomainName = domainName;
            PublicIP = publicIP;
            FullName = fullName;
        }
    }
}
