/*
 * Treats two PermissionModel values as equal when both Area and Key match, for use in sets and
 * Distinct.
 */
using System.Collections.Generic;
using Taltetra.Service.Roles.Models;

namespace ConnectionServiceClient.Receivers
{
    public class PermissionModelComparer : IEqualityComparer<PermissionModel>
    {
        public bool Equals(PermissionModel x, PermissionModel y)
        {
            // Two null models are equal, and a null model also equals one whose Area and Key are
            // both null.
            return x?.Area == y?.Area && x?.Key == y?.Key;
        }

        public int GetHashCode(PermissionModel obj)
        {
            return unchecked((0 * 397) ^ obj.Area.GetHashCode())*397 ^ obj.Key.GetHashCode();
        }
    }
}
