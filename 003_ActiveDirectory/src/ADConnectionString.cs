/*
 * Turns a server name and optional domain into an LDAP path. In FQDN mode the stored string is
 * split on dots: the first label becomes the server and the remaining labels become DC components.
 * Secure mode keeps the :636 port on the server. Factory methods set both flags for a raw string,
 * while the public constructor infers them from its arguments.
 */
using System.Collections.Generic;
using System.Linq;

namespace ActiveDirectory
{
    /// <summary>
    /// This class makes sure that the forms of connection string are valid across the solution
    /// </summary>
    public class ADConnectionString 
    {
        public const string LDAPSPortSuffix = ":636";
        public const string LDAPPrefix = "LDAP://";

        private readonly string _connectionString;

        public static ADConnectionString BuildFQDN(string connectionString)
        {
            return new ADConnectionString(connectionString) {IsFQDN = true, IsSecure = false };
        }

        public static ADConnectionString BuildADConnectionString(string connectionString)
        {
            return new ADConnectionString(connectionString) { IsFQDN = false, IsSecure = false };
        }

        public static ADConnectionString BuildSecureFQDN(string connectionString)
        {
            return new ADConnectionString(connectionString) { IsFQDN = true, IsSecure = true };
        }

        public static ADConnectionString BuildSecureADConnectionString(string connectionString)
        {
            return new ADConnectionString(connectionString) { IsFQDN = false, IsSecure = true };
        }

        /// <summary>
        /// Empty labels are dropped, so "dc1..corp" yields dc1 and corp; the split is recomputed on
        /// every read.
        /// </summary>
        private IEnumerable<string> FQDNParts => _connectionString.Split(new[] { '.' }, System.StringSplitOptions.RemoveEmptyEntries);

        public bool IsFQDN { get; private set; }
        public bool IsSecure { get; private set; }

        private ADConnectionString(string connectionString)
        {
            _connectionString = connectionString;
        }

        /// <summary>
        /// Example: ("dc1:636", "corp.local") gives IsFQDN true, IsSecure true and stored string
        /// "dc1:636.corp.local"; a null or empty domain stores the server name alone.
        /// </summary>
        public ADConnectionString(string serverName, string domainName)
        {
            IsFQDN = !string.IsNullOrEmpty(domainName);
            IsSecure = serverName.Contains(LDAPSPortSuffix);
            _connectionString = IsFQDN ? serverName + "." + domainName : serverName ?? "";
        }

        public string LDAPConnectionString
        {
            get
            {
                var domainRecord = string.Join(",", DomainParts.Select(f => "DC=" + f));
                return string.IsNullOrEmpty(domainRecord) ? LDAPPrefix + ServerName : $"{LDAPPrefix}{ServerName}/{domainRecord}";
            }
        }

        public string ServerName
        {
            get
            {
                // In FQDN mode only the first label is the server; an empty stored string yields
                // "" instead of letting First throw.
                return IsFQDN ?
                    FQDNParts.Any() ? UpdateLdapServerAddress(FQDNParts.GetComputerName()) : ""
                    :
                    UpdateLdapServerAddress(_connectionString);
            }
        }
        public string Domain => !IsFQDN ? "" : string.Join(".", FQDNParts.GetDomainParts());

        public IEnumerable<string> DomainParts => !IsFQDN ? new List<string>() : FQDNParts.GetDomainParts();

        private string UpdateLdapServerAddress(string connectionString)
        {
            // The port is stripped everywhere and re-added once, so the result carries :636
            // exactly when IsSecure is set, whatever the input held.
            var noPort = connectionString.Replace(LDAPSPortSuffix, "");
            return IsSecure ? noPort + LDAPSPortSuffix : noPort;
        }
    }
}
