/*
 * Treats two policy access entries as equal when both PolicyName and AccessType match. The hash
 * uses the same pair, so it agrees with Equals.
 */
using System;
using System.Collections.Generic;
using ApplicationDataDLL;

namespace Server.CleverService
{
    internal class PolicyAccessComparer : IEqualityComparer<clsPolicyAccess>
    {
        public bool Equals(clsPolicyAccess x, clsPolicyAccess y)
        {
            if (ReferenceEquals(x, y)) return true;
            return x.PolicyName == y.PolicyName && x.AccessType == y.AccessType;
        }

        public int GetHashCode(clsPolicyAccess obj)
        {
            return Tuple.Create(obj.PolicyName, obj.AccessType).GetHashCode();
        }
    }
}
