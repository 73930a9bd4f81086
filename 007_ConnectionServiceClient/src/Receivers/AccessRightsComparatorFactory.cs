/*
 * Builds predicates over clsAccessRight2 for filtering access rights by cloud-user flag, entity
 * name or cloud id.
 */
using System;
using ApplicationDataDLL;

namespace ConnectionServiceClient.Receivers
{
    public class AccessRightsComparatorFactory : IAccessRightsComparatorFactory
    {
        /// <summary>
        /// The cloud and non-cloud predicates are exact complements, so together they split any set
        /// of rights.
        /// </summary>
        public Func<clsAccessRight2, bool> CreateCloudUserComparator() => rights => rights.IsCloudUser;

        public Func<clsAccessRight2, bool> CreateNonCloudUserComparator() => rights => !rights.IsCloudUser;

        public Func<clsAccessRight2, bool> CreateEntityNameComparator(string entityName) => rights => rights.EntityName == entityName;

        public Func<clsAccessRight2, bool> CreateCloudIdComparator(string cloudId) => rights => rights.CloudId == cloudId;
    }
}
