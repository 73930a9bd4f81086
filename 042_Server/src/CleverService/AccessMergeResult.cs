/*
 * Carries a collection of access rights plus a flag saying whether they changed; the constructor
 * that takes only the rights always sets the flag to true.
 */
using System.Collections.Generic;

namespace Server.CleverService
{
    public class AccessMergeResult<T> where T : class
    {
        public bool HasChanges;

        public IEnumerable<T> AccessRights;

        public AccessMergeResult(bool hasChanges, IEnumerable<T> accessRights)
        {
            HasChanges = hasChanges;
            AccessRights = accessRights;
        }

        public AccessMergeResult(IEnumerable<T> accessRights)
        {
            HasChanges = true;
            AccessRights = accessRights;
        }
    }
}
