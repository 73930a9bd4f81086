using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;
using ApplicationDataDLL;

namespace Server.Services.Stats.DeviceHistory
{
    public interface IDeviceHistoryStore
    {
        IEnumerable<DeviceHistoryLog> Read(int deviceId, DateTime startDate, DateTime endDate);
    }
}
