using System;
using GarneRo.Core.Extensions;

namespace Server.Services.Stats.DeviceHistory
{
    public interface IDeviceHistoryProvider
    {
        DeviceLogs GetStats(int deviceId, DateTime startDate, DateTime endDate);
    }
}
