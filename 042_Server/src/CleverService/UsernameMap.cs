/*
 * Holds one parsed username pair. Build accepts only an array of exactly two items and returns
 * null otherwise. The comparer matches pairs by key alone, ignoring case under the invariant
 * culture; CustomUsernameMapBuilder relies on it to drop repeated keys.
 */
using System;
using System.Collections.Generic;

namespace Server.CleverService
{
    public class UsernameMap
    {
        public static UsernameMap Build(string[] mapArray)
        {
            if (mapArray.Length != 2)
            {
                return null;
            }
            return new UsernameMap(mapArray);
        }

        private UsernameMap(string[] mapping)
        {
            if (mapping.Length > 1)
            {
                Key = mapping[0];
                Value = mapping[1];
            }
        }

        public string Key { get; }

        public string Value { get; }
    }
    
    public sealed class UsernameMapEqualityComparer : IEqualityComparer<UsernameMap>
    {
        public bool Equals(UsernameMap x, UsernameMap y)
        {
            if (ReferenceEquals(x, y)) return true;
            if (ReferenceEquals(x, null)) return false;
            if (ReferenceEquals(y, null)) return false;
            if (x.GetType() != y.GetType()) return false;
            return string.Equals(x.Key, y.Key, StringComparison.InvariantCultureIgnoreCase);
        }

        public int GetHashCode(UsernameMap obj)
        {
            // Hashing uses the same case-insensitive comparer as Equals, so keys that differ only
            // in case get equal hashes.
            return obj.Key == null ? 0 : StringComparer.InvariantCultureIgnoreCase.GetHashCode(obj.Key);
        }
    }
}
