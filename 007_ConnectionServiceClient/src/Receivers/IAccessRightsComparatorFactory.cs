using System;
using ApplicationDataDLL;

namespace ConnectionServiceClient.Receivers
{
    /// <summary>
    /// Describes a Factory for accessing Comparator Function Instances.
    /// </summary>
    /// <remarks>
    /// This allows us to mock this out and test Comparator Generators more generically.
    /// </remarks>
    public interface IAccessRightsComparatorFactory
    {
        /// <summary>
        /// Create a comparator function.
        /// </summary>
        /// <returns>
        /// A Comparator Function that can be used in various LINQ functions.
        /// </returns>
        /// <remarks>
        /// Keep in mind, the comparators are actually evaluated in order to facilitate generic testing.
        /// </remarks>
        Func<clsAccessRight2, Boolean> CreateCloudUserComparator();

        Func<clsAccessRight2, Boolean> CreateNonCloudUserComparator();

        Func<clsAccessRight2, Boolean> CreateEntityNameComparator(string entityName);

        Func<clsAccessRight2, Boolean> CreateCloudIdComparator(string cloudId);
    }
}
