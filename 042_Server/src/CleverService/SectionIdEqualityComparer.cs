/*
 * Two sections are equal when they have the same runtime type and ordinal-equal Ids; names are
 * ignored. A null Id hashes to zero. Comparer returns a new instance on each access.
 */
using System.Collections.Generic;
using Clever;

namespace Server.CleverService
{
    public class SectionIdEqualityComparer : IEqualityComparer<Section>
    {
        public static SectionIdEqualityComparer Comparer => new SectionIdEqualityComparer();
        
        public bool Equals(Section x, Section y)
        {
            if (ReferenceEquals(x, y)) return true;
            if (ReferenceEquals(x, null)) return false;
            if (ReferenceEquals(y, null)) return false;
            if (x.GetType() != y.GetType()) return false;
            return string.Equals(x.Id, y.Id);
        }

        public int GetHashCode(Section obj)
        {
            return obj.Id?.GetHashCode() ?? 0;
        }
    }
}
