/*
 * Checks each section's Properties map of property lists keyed "groupPolicy" and "policy", and
 * reports the whole scheme invalid if any one section fails.
 */
using System.Collections.Generic;
using System.Linq;
using MsmProfiles;

namespace Server.PolicyProfiles
{
    public class PoliciesRetrievalSchemeSectionPropertiesValidator
    {
        public static bool SchemeContainsInvalidSectionProperties(PoliciesRetrievalScheme scheme)
        {
            // Sections must be non-null; PoliciesRetrievalSchemeValidator calls this only after
            // its null-sections check.
            return scheme.Sections.Any(SectionInvalid);
        }
        
        /// <summary>
        /// A section fails when its map is null or empty, or when either known key is present with
        /// a null or empty list. Other keys are not checked: a map holding only "other" with an
        /// empty list passes, while one holding "policy" with an empty list fails.
        /// </summary>
        private static bool SectionInvalid(PoliciesRetrievalSchemeSection scheme)
        {
            if (SectionPropertiesAreNullOrEmpty(scheme))
            {
                return true;
            }
            
            // Without a "groupPolicy" key, the "policy" entry alone decides, and when that key is
            // also absent the section passes.
            if (GroupPolicyPropertiesDoNotExist(scheme))
            {
                return PolicyPropertiesExistAndAreInvalid(scheme.Properties);
            }

            // Every entry that is present must be non-empty; the indexer cannot miss here because
            // the key was checked above.
            return GroupPolicyPropertiesAreInvalid(scheme.Properties["groupPolicy"]) || PolicyPropertiesExistAndAreInvalid(scheme.Properties);
        }
        
        private static bool GroupPolicyPropertiesDoNotExist(PoliciesRetrievalSchemeSection scheme)
        {
            return !scheme.Properties.ContainsKey("groupPolicy");
        }
        
        private static bool SectionPropertiesAreNullOrEmpty(PoliciesRetrievalSchemeSection scheme)
        {
            return scheme.Properties == null || !scheme.Properties.Any();
        }

        private static bool PolicyPropertiesExistAndAreInvalid(
            IReadOnlyDictionary<string, IEnumerable<string>> properties)
        {
            if (!properties.ContainsKey("policy")) return false;

            var policyProperties = properties["policy"];

            return PolicyPropertiesAreInvalid(policyProperties);
        }

        private static bool GroupPolicyPropertiesAreInvalid(IEnumerable<string> groupPolicyProperties)
        {
            return PropertiesAreInvalid(groupPolicyProperties);
        }

        private static bool PolicyPropertiesAreInvalid(IEnumerable<string> policyProperties)
        {
            return PropertiesAreInvalid(policyProperties);
        }

        private static bool PropertiesAreInvalid(IEnumerable<string> policyProperties)
        {
            return policyProperties == null || !policyProperties.Any();
        }
    }
}
