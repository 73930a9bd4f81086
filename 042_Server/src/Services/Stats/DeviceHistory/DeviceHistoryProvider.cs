/*
 * Answers a device's logon history for a UTC date range. The range is converted out of UTC with
 * the configured time zone before the store is queried, because the store works in that zone's
 * local time. The sanitizer then pairs the events into logon intervals and converts them back to
 * UTC.
 */
using System;
using GarneRo.Core.Extensions;

namespace Server.Services.Stats.DeviceHistory
{
    public class DeviceHistoryProvider : IDeviceHistoryProvider
    {
        private readonly IDeviceHistoryStore _store;
        private readonly IDeviceHistorySanatizer _sanatizer;
        private readonly TimeZoneInfo _timeZoneInfo;

        public DeviceHistoryProvider(IDeviceHistoryStore store, IDeviceHistorySanatizer sanatizer, TimeZoneInfo timeZoneInfo)
        {
            _store = store;
            _sanatizer = sanatizer;
            _timeZoneInfo = timeZoneInfo;
        }

        public DeviceLogs GetStats(int deviceId, DateTime startDate, DateTime endDate)
        {
            var events = _store.Read(deviceId, startDate.FromUtc(_timeZoneInfo), endDate.FromUtc(_timeZoneInfo));
            var userLogonTimes = _sanatizer.BuildUserLogonTimes(events);

            return new DeviceLogs
            {
                UserLogonTimes = userLogonTimes
            };
        }
    }
}
