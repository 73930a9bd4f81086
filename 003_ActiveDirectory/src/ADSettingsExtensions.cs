/*
 * Helpers for building LDAP paths: one removes every '/' from a server name, the other turns
 * "corp.local" into "DC=corp,DC=local", skipping empty labels.
 */
using System.Linq;

namespace ActiveDirectory
{
    public static class ADSettingsExtensions
    {
        public static string SanitiseLDAPServerName(this string input)
        {
            return input.Replace(@"/", "");
        }

        public static string DecomposeFQDNToLDAPConnectionString(this string fqdn)
        {
            return string.Join(",", fqdn.Split(new[] {"."}, System.StringSplitOptions.RemoveEmptyEntries).Select(f => "DC=" + f));
        }
    }
}
