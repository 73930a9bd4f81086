using System;
using System.Collections.Generic;

namespace Server.Services.Stats
{
    public interface IDeviceStatsProvider
    {
        IEnumerable<string> AvailableColumns();
        IEnumerable<DeviceStats> GetStats(IEnumerable<int> clientIds, DateTime? startDate = null);
    }
}
