/*
 * Rejects a filter that is null, has no Source, has an empty Property name, or has no Values.
 */
using System.Linq;
using MsmProfiles;

namespace Server.PolicyProfiles
{
    public class PoliciesRetrievalSchemeFilterValidator
    {
        public static bool IsInvalidFilter(PoliciesRetrievalSchemeFilter filter)
        {
            // The null check sits in the first test, and || stops at the first true result, so the
            // later tests never dereference a null filter.
            return FilterContainsInvalidSource(filter) || FilterContainsInvalidProperty(filter) ||
                   FilterContainsInvalidValues(filter);
        }

        private static bool FilterContainsInvalidSource(PoliciesRetrievalSchemeFilter filter)
        {
            if (filter == null)
            {
                return true;
            }
            
            return filter.Source == null;
        }

        private static bool FilterContainsInvalidProperty(PoliciesRetrievalSchemeFilter filter)
        {
            return string.IsNullOrEmpty(filter.Property);
        }

        private static bool FilterContainsInvalidValues(PoliciesRetrievalSchemeFilter filter)
        {
            return filter.Values == null || !filter.Values.Any();
        }
    }
}
