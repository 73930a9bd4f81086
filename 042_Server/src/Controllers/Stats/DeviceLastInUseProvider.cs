/*
 * Finds a client's last in-use time from its device history between a start time and now, using
 * the last logon entry that has a real user.
 */
using System;
using System.Linq;
using GarneRo.Core;
using Server.Services.Stats.DeviceHistory;

namespace Server.Controllers.Stats
{
    public class DeviceLastInUseProvider : IDeviceLastInUseProvider
    {
        private readonly IDeviceHistoryProvider _historyProvider;
        private readonly ITimeProvider _time;

        public DeviceLastInUseProvider(IDeviceHistoryProvider historyProvider, ITimeProvider time)
        {
            _historyProvider = historyProvider;
            _time = time;
        }

        public DateTime GetLastInUseTime(DateTime start, int clientID)
        {
            var lastInUse = NoLastInUseTimeFound;
            // A null UserLogonTimes makes the whole expression null, which leaves
            // NoLastInUseTimeFound as the result.
            var loggedOnTime = _historyProvider.GetStats(clientID, start, _time.UtcNow)
                .UserLogonTimes?.LastOrDefault(UserIsLoggedOn);

            if (loggedOnTime != null)
            {
                // An entry with no End uses its Start instead.
                lastInUse = loggedOnTime.End ?? loggedOnTime.Start;
            }

            return lastInUse;
        }

        private static bool UserIsLoggedOn(UserLogonTime time)
        {
            var stillLoggedOn = time.Username != "No User Logged On";
            return stillLoggedOn;
        }

        /// <summary>
        /// DateTime.MinValue is the not-found marker that callers compare results against.
        /// </summary>
        public static readonly DateTime NoLastInUseTimeFound = DateTime.MinValue;
    }
}
