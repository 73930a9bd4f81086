/*
 * Drops every entity whose common id is duplicated, keeping none of the copies, and logs how many
 * were removed.
 */
namespace Server.Data
{
    using global::Data.Models;
    using log4net;
    using System.Collections.Generic;
    using System.Linq;

    public class DuplicateEntryRemover : IDuplicateEntityResolver
    {
        private static readonly ILog Log = LogManager.GetLogger("InsightDataQueryLogger");

        public IEnumerable<T> Resolve<T>(IEnumerable<T> duplicates, IEnumerable<T> fullData) where T : ICommonIdEntity
        {
            var sourceData = fullData.ToList();
            var dupes = duplicates.ToList();

            // Except removes any source entity the comparer matches to a duplicate, and it also
            // collapses equal results. Ids 5, 5, 7 leave only 7.
            var resolvedData = sourceData.Cast<ICommonIdEntity>().Except(dupes.Cast<ICommonIdEntity>(),new CommonIdEqualityComparer()).Cast<T>().ToList();

            dupes
                .IfAnyDo(
                    dupesValue =>
                        Log.WarnFormat("Removed {0} duplicates with IDs: [{1}]", sourceData.Count - resolvedData.Count,
                            string.Join(",", dupesValue.Take(20).Select(x => x.CommonId))));

            return resolvedData;
        }
    }
}
