using System;
using System.Collections.Generic;

namespace ServerApp.Reporting
{
    public sealed class UsernameGroupIdEqualityComparer : IEqualityComparer<UserToGroup>
    {
        public bool Equals(UserToGroup x, UserToGroup y)
        {
            if (ReferenceEquals(x, y)) return true;
            if (ReferenceEquals(x, null)) return false;
            if (ReferenceEquals(y, null)) return false;
            if (x.GetType() != y.GetType()) return false;
            return string.Equals(x.Username, y.Username) && x.GroupId == y.GroupId;
        }

        public int GetHashCode(UserToGroup obj)
        {
            unchecked
            {
                return ((obj.Username != null ? obj.Username.GetHashCode() : 0) * 397) ^ obj.GroupId;
            }
        }
    }
}
