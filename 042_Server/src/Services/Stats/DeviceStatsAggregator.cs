/*
 * Combines per-device statistics from several providers into one JSON array with one object per
 * device. At construction, any provider whose columns overlap those of an earlier provider,
 * ignoring case, is discarded, so each column has a single source. A request removes the id column
 * and queries only the providers that offer a requested column. It then merges each device's
 * results across providers into one object and projects the requested columns plus the id.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using GarneRo.Core.Extensions;
using log4net;
using Newtonsoft.Json.Linq;

namespace Server.Services.Stats
{
    public class DeviceStatsAggregator : IDeviceStatsAggregator
    {
        private const string IdColumn = "id";
        private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);
        private readonly IEnumerable<IDeviceStatsProvider> _providers;

        public DeviceStatsAggregator(IEnumerable<IDeviceStatsProvider> providers)
        {
            // Provider order decides ownership: the first provider to claim a column keeps it, and
            // later conflicting providers are logged and left out entirely.
            _providers = RemoveSubsequentProvidersWithConflictingColumns(providers);
        }

        private static IEnumerable<IDeviceStatsProvider> RemoveSubsequentProvidersWithConflictingColumns(
            IEnumerable<IDeviceStatsProvider> providers)
        {
            var acceptedProviders = new List<IDeviceStatsProvider>();
            var acceptedColumns = new List<string>();
            foreach (var provider in providers)
            {
                // Matching ignores case, so two providers whose column names differ only in letter
                // case still conflict.
                var conflictingColumns = acceptedColumns
                    .Intersect(provider.AvailableColumns(), StringComparer.InvariantCultureIgnoreCase).ToList();
                if (!conflictingColumns.Any())
                {
                    acceptedProviders.Add(provider);
                    acceptedColumns.AddRange(provider.AvailableColumns());
                    Log.InfoFormat("Adding provider: {0} with column(s): {1}", provider.GetPrettyName(),
                        string.Join(", ", provider.AvailableColumns()));
                }
                else
                {
                    Log.ErrorFormat("Provider: {0} has column(s): {1} that are in another provider, will not use.",
                        provider.GetPrettyName(), string.Join(", ", conflictingColumns));
                }
            }

            return acceptedProviders;
        }


        public JArray GetStats(IEnumerable<int> clientIds, IEnumerable<string> columns, DateTime? startDate = null)
        {
            // The id is always written from the device key in SelectColumnsFromDeviceStats. A
            // requested id column is stripped here so the property is not added twice.
            var sanitizedColumns = RemoveDeviceIdColumnIfPresent(columns);
            return new JArray(
                GetRequiredProviders(sanitizedColumns)
                    .Select(provider => provider.GetStats(clientIds, startDate)).SelectMany(clientDetails => clientDetails)
                    .GroupBy(client => client.Id)
                    .Select(MergeDeviceStats)
                    .Select(deviceStats => SelectColumnsFromDeviceStats(sanitizedColumns, deviceStats)));
        }

        private static List<string> RemoveDeviceIdColumnIfPresent(IEnumerable<string> columns)
        {
            return columns.Where(c => !c.IsSameAs(IdColumn)).ToList();
        }

        private IEnumerable<IDeviceStatsProvider> GetRequiredProviders(IEnumerable<string> requestedColumns)
        {
            return _providers.Where(p =>
                requestedColumns.Intersect(p.AvailableColumns(), StringComparer.InvariantCultureIgnoreCase).Any());
        }

        private static DeviceStats MergeDeviceStats(IGrouping<int, DeviceStats> dataForSingleClient)
        {
            return new DeviceStats {Id = dataForSingleClient.Key, Data = MergeClientData(dataForSingleClient)};
        }

        private static JObject MergeClientData(IEnumerable<DeviceStats> dataForSingleClient)
        {
            // The first provider's JObject is merged into in place. Because columns never overlap
            // between accepted providers, the merge is a union of properties. Groups are never
            // empty, so Aggregate without a seed is fine here.
            return dataForSingleClient.Select(deviceStats => deviceStats.Data)
                .Aggregate((d, t) =>
                {
                    d.Merge(t);
                    return d;
                });
        }

        private static JObject SelectColumnsFromDeviceStats(IEnumerable<string> columns, DeviceStats deviceStats)
        {
            //STYLECOP - It cannot figure out how to look ahead when declaring an anonymous object.  
            // Even if we could look ahead we then wouldn't be able to know what T is.
            var result = new
                JObject
                {
                    {IdColumn, deviceStats.Id},
                };
            // Each requested column becomes a property under its camel-cased name, with its value
            // taken from GetColumn on the merged stats.
            result.Add(
                columns.Select(column => new JProperty(column.ToCamelCase(), deviceStats.GetColumn(column))));
            return result;
        }
    }
}
