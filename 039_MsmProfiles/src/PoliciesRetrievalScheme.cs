using System.Collections.Generic;

namespace MsmProfiles
{
    public class PoliciesRetrievalScheme
    {
        public IEnumerable<PoliciesRetrievalSchemeSection> Sections { get; set; }
    }

    public class PoliciesRetrievalSchemeSection
    {
        public string Name { get; set; }
        public PoliciesRetrievalSchemeFilter Filter { get; set; }
        public Dictionary<string, IEnumerable<string>> Properties { get; set; }
    }

    public static class PoliciesRetrievalSchemeSectionExtensions
    {
        public static IEnumerable<string> SectionProperties(this PoliciesRetrievalSchemeSection section, string key)
        {
            if (section.Properties == null)
                return null;

            if (!section.Properties.ContainsKey(key))
                return null;

            return section.Properties[key];
        }
    }

    public enum PoliciesRetrievalSchemeFilterSource
    {
        GroupPolicy,
        Policy
    }

    public class PoliciesRetrievalSchemeFilter
    {
        public PoliciesRetrievalSchemeFilterSource? Source { get; set; }
        public string Property { get; set; }
        public IEnumerable<string> Values { get; set; }
    }
}
