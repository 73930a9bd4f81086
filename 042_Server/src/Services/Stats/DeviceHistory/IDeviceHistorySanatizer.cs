using System;
using System.Collections.Generic;
using System.Linq;
using ApplicationDataDLL;
using GarneRo.Core.Extensions;

namespace Server.Services.Stats.DeviceHistory
{
    public interface IDeviceHistorySanatizer
    {
        IEnumerable<UserLogonTime> BuildUserLogonTimes(IEnumerable<DeviceHistoryLog> deviceHistoryLogs);
        IEnumerable<DeviceHistoryLog> NoSequentialSameLogType(IEnumerable<DeviceHistoryLog> inputLogs);
    }
}
