/*
 * Gets managed policies from guid and version pairs or from an MD5 hash, and reports the current
 * policy MD5.
 */
using System.Collections.Generic;
using PolicyEngine;

namespace Server.ManagedPolicies
{
    public interface IManagedPolicyDiffer
    {
        PolicyEngine.ManagedPolicies GetManagedPolicies(IList<ManagedPolicyGuidVersionPair> managedPolicyVersions);
        PolicyEngine.ManagedPolicies GetManagedPolicies(string md5Hash);
        string GetPolicyMd5();
    }
}
