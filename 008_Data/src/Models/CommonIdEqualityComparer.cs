/*
 * Treats two common-ID entities as equal when they have the same runtime type and the same
 * CommonId. Hashing on CommonId alone keeps equal items in one bucket.
 */
using System.Collections.Generic;

namespace Data.Models
{
    public sealed class CommonIdEqualityComparer : IEqualityComparer<ICommonIdEntity>
    {
        public bool Equals(ICommonIdEntity x, ICommonIdEntity y)
        {
            if (ReferenceEquals(x, y)) return true;
            if (ReferenceEquals(x, null)) return false;
            if (ReferenceEquals(y, null)) return false;
            // So a Website and an Application that both have CommonId 7 differ, though they hash
            // alike.
            if (x.GetType() != y.GetType()) return false;
            return x.CommonId == y.CommonId;
        }

        public int GetHashCode(ICommonIdEntity obj)
        {
            return obj.CommonId.GetHashCode();
        }
    }
}
