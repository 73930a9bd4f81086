/*
 * Supplies the single "LastLogin" stats column. For each requested client id, it asks the
 * last-in-use provider for the latest in-use time since a start date. That time is formatted as an
 * ISO 8601 round-trip string.
 */
using Newtonsoft.Json.Linq;
using Server.Services.Stats;
using System;
using System.Collections.Generic;
using System.Linq;

namespace Server.Controllers.Stats
{
    public class DeviceLastInUseProviderStats : IDeviceStatsProvider
    {
        private readonly IDeviceLastInUseProvider _deviceLastInUseProvider;

        public DeviceLastInUseProviderStats(IDeviceLastInUseProvider deviceLastInUseProvider)
        {
            _deviceLastInUseProvider = deviceLastInUseProvider;
        }

        public IEnumerable<string> AvailableColumns()
        {
            return new List<string> {"LastLogin"};
        }

        public IEnumerable<DeviceStats> GetStats(IEnumerable<int> clientIds, DateTime? startDate = null)
        {
            // Without a start date no rows are produced at all, not even rows with empty values.
            if (!startDate.HasValue)
            {
                return new List<DeviceStats>();
            }

            // Deferred: the provider is queried for each id only when the result is enumerated.
            return clientIds.Select(
                c => new DeviceStats
                {
                    Id = c,
                    Data = JObject.FromObject(new {LastLogin = GetLastInUseTimeForClient(startDate.Value, c)})
                });
        }

        private string GetLastInUseTimeForClient(DateTime startDate, int c)
        {
            var lastInUse = _deviceLastInUseProvider.GetLastInUseTime(startDate, c);
            if (lastInUse == DeviceLastInUseProvider.NoLastInUseTimeFound)
            {
                // The provider's "not found" value becomes null, which JObject.FromObject writes
                // as a JSON null LastLogin.
                return null;
            }

            return lastInUse.ToString("O");
        }
    }
}
