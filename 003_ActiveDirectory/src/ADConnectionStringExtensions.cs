/*
 * Splits an FQDN's label sequence into its first label, the computer name, and the remaining
 * labels forming the domain; GetComputerName throws on an empty sequence.
 */
using System.Collections.Generic;
using System.Linq;

namespace ActiveDirectory
{
    public static class ADConnectionStringExtensions
    {
        public static string GetComputerName(this IEnumerable<string> fqdnParts)
        {
            return fqdnParts.First();
        }

        public static IEnumerable<string> GetDomainParts(this IEnumerable<string> fqdnParts)
        {
            return fqdnParts.Skip(1);
        }
    }
}
