using System;
using System.Collections.Generic;
using System.Linq;
using GarneRo.Core.Extensions;
using Newtonsoft.Json.Linq;

namespace Server.Services.Stats
{
    public interface IDeviceStatsAggregator
    {
        JArray GetStats(IEnumerable<int> clientIds, IEnumerable<string> columns, DateTime? startDate = null);
    }
}
