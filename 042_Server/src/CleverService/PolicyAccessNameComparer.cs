/*
 * Treats two policy access records as equal when their PolicyName values match.
 */
namespace Server.CleverService
{
    using System.Collections.Generic;
    using ApplicationDataDLL;

    internal class PolicyAccessNameComparer : IEqualityComparer<clsPolicyAccess>
    {
        public bool Equals(clsPolicyAccess x, clsPolicyAccess y) => ReferenceEquals(x, y) || x.PolicyName == y.PolicyName;

        /// <summary>
        /// A null PolicyName hashes to 0, so records Equals matches still share a hash.
        /// </summary>
        public int GetHashCode(clsPolicyAccess obj) => obj.PolicyName == null ? 0 : obj.PolicyName.GetHashCode();
    }
}
