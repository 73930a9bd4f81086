/*
 * Holds an Id with a JSON payload, and adds helpers that read a payload field by name and list an
 * object's serialized property names.
 */
using Newtonsoft.Json.Linq;
using System.Collections.Generic;
using System.Linq;

namespace Server.Services.Stats
{
    public class DeviceStats
    {
        public int Id;
        public JObject Data;
    }

    public static class DeviceStatsExtensions
    {
        public static JToken GetColumn(this DeviceStats stats, string column)
        {
            // The lookup ignores case, and a missing property yields null instead of throwing.
            return stats.Data.Property(column, System.StringComparison.InvariantCultureIgnoreCase)?.Value;
        }

        public static IEnumerable<string> ToColumns<T>(this T item)
        {
            // Names come from Json.NET serialization of the item, so they follow its member
            // naming.
            return JObject.FromObject(item)
                 .Properties()
                 .Select(p => p.Name);
        }

    }
}
