/*
 * Picks out each entity whose common id is shared with another entity in the list, and logs a
 * warning naming the entity kind. The kind is judged from the first element alone. Only captures,
 * windows, applications and websites are checked; any other kind, or an empty list, gives an empty
 * result.
 */
namespace Server.Data
{
    using global::Data.Models;
    using log4net;
    using System.Collections.Generic;
    using System.Linq;
    using global::Data.PseudoModels;
    using Capture = global::Data.PseudoModels.Capture;

    public class DuplicateEntityFinder
    {
        private static readonly ILog Log = LogManager.GetLogger("InsightDataQueryLogger");

        public static IEnumerable<T> FindDuplicates<T>(IEnumerable<T> entities) where T : ICommonIdEntity
        {
            // Materialized once so that the type test and the grouping read the same data.
            var fullData = entities.ToList();
            var firstRecord = fullData.FirstOrDefault();
            if (firstRecord is Capture)
            {
                return GetDuplicates(fullData)
                    .IfAnyDo(captures => Log.WarnFormat("Found {0} duplicate common_ids in Captures log", captures.Count()));
            }
            if (firstRecord is Window)
            {
                return
                    GetDuplicates(fullData)
                        .IfAnyDo(windows => Log.WarnFormat("Found {0} duplicate common_ids in Windows log", windows.Count()));
            }
            if (firstRecord is Application)
            {
                return
                    GetDuplicates(fullData)
                        .IfAnyDo(apps => Log.WarnFormat("Found {0} duplicate common_ids in Application log", apps.Count()));
            }
            if (firstRecord is Website)
            {
                return
                    GetDuplicates(fullData)
                        .IfAnyDo(websites => Log.WarnFormat("Found {0} duplicate common_ids in Website log", websites.Count()));
            }

            return new List<T>();
        }

        private static IEnumerable<T> GetDuplicates<T>(IEnumerable<T> findDuplicates) where T : ICommonIdEntity
        {
            // Every member of a shared-id group is returned, not just the extras. Ids 5, 5, 7 give
            // both records with id 5, and the warning then reports 2.
            return findDuplicates.GroupBy(x => x.CommonId).Where(group => group.Count() > 1).SelectMany(group => group.ToList());
        }
    }
}
