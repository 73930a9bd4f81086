/*
 * Rejects a list of applicator data if any entry has null or empty Properties, or uses a property
 * name that is not a public property of clsGroupPolicy.
 */
using System.Linq;
using System.Reflection;
using ApplicationDataDLL;
using Server.Controllers;

namespace Server.PolicyProfiles
{
    public class PolicyApplicatorDatumValidator
    {
        public static bool PoliciesAreInvalid(System.Collections.Generic.List<PolicyApplicatorDatum> policies)
        {
            if (policies.Any(p => p.Properties == null)) return true;

            if (policies.Any(p => p.Properties.Count == 0)) return true;

            return policies.Any(PropertiesDoNotExist);
        }

        private static bool PropertiesDoNotExist(PolicyApplicatorDatum policy)
        {
            return policy.Properties.Keys.Select(PropertyExistsOnClsGroupPolicy).Any(keyExists => !keyExists);
        }

        private static bool PropertyExistsOnClsGroupPolicy(string propertyPath)
        {
            // Names must match exactly, including case; the reflection lookup runs again for every
            // key checked.
            return typeof(clsGroupPolicy).GetProperties().Any(property => property.Name == propertyPath);
        }
    }
}
