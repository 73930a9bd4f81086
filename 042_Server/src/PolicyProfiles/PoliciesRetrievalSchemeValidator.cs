/*
 * Validates a policies retrieval scheme in a fixed order: a null scheme or null Sections, then
 * empty section names, then each section's filter, then each section's property lists.
 */
using System.Linq;
using MsmProfiles;

namespace Server.PolicyProfiles
{
    public class PoliciesRetrievalSchemeValidator
    {
        public static bool SchemeIsNotValid(PoliciesRetrievalScheme scheme)
        {
            // The order matters because || stops at the first failing test. The null check
            // therefore shields the later tests that enumerate Sections, and a scheme with null
            // Sections returns true without reaching them.
            return SchemeContainNullSections(scheme) || SchemeContainsInvalidSectionNames(scheme) ||
                   SchemeContainsInvalidSectionFilters(scheme) || SchemeContainsInvalidSectionProperties(scheme);
        }
        
        private static bool SchemeContainNullSections(PoliciesRetrievalScheme scheme)
        {
            return scheme?.Sections == null;
        }
        
        private static bool SchemeContainsInvalidSectionNames(PoliciesRetrievalScheme scheme)
        {
            return scheme.Sections.Any(s => string.IsNullOrEmpty(s.Name));
        }

        private static bool SchemeContainsInvalidSectionFilters(PoliciesRetrievalScheme scheme)
        {
            return scheme.Sections.Any(s => PoliciesRetrievalSchemeFilterValidator.IsInvalidFilter(s.Filter));
        }

        private static bool SchemeContainsInvalidSectionProperties(PoliciesRetrievalScheme scheme)
        {
            return PoliciesRetrievalSchemeSectionPropertiesValidator.SchemeContainsInvalidSectionProperties(scheme);
        }
    }
}
