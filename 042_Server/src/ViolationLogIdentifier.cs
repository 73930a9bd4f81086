/*
 * Identifies a violation log entry by computer name, username and capture term. The comparer
 * treats two identifiers as equal when all three strings match ordinally, with nulls allowed, and
 * hashes the same three fields.
 */
using System.Collections.Generic;

namespace Server
{
    public class ViolationLogIdentifier
    {
        public string ComputerName { get; set; }

        public string Username { get; set; }

        public string CaptureTerm { get; set; }
    }

    public class ViolationLogIdentifierEqualityComparer : IEqualityComparer<ViolationLogIdentifier>
    {
        public bool Equals(ViolationLogIdentifier x, ViolationLogIdentifier y)
        {
            if (ReferenceEquals(x, y))
            {
                return true;
            }
            if (x == null)
            {
                return false;
            }
            if (y == null)
            {
                return false;
            }
            // Objects of different runtime types are never equal, even when all three fields
            // match.
            if (x.GetType() != y.GetType())
            {
                return false;
            }
            return string.Equals(x.ComputerName, y.ComputerName)
                && string.Equals(x.Username, y.Username)
                && string.Equals(x.CaptureTerm, y.CaptureTerm);
        }

        public int GetHashCode(ViolationLogIdentifier obj)
        {
            // Each field's hash is folded in with multiply-by-397 and XOR, and overflow wraps
            // because of unchecked. A null field contributes 0, so equal objects always hash
            // alike.
            unchecked
            {
                var hashCode = obj.ComputerName != null ? obj.ComputerName.GetHashCode() : 0;
                hashCode = (hashCode * 397) ^ (obj.Username != null ? obj.Username.GetHashCode() : 0);
                hashCode = (hashCode * 397) ^ (obj.CaptureTerm != null ? obj.CaptureTerm.GetHashCode() : 0);
                return hashCode;
            }
        }
    }
}
