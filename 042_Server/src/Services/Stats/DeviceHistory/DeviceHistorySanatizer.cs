/*
 * Turns raw device history events into per-session logon intervals. Events are grouped by session
 * id, and events with no session id are dropped. Only LogOn and LogOff entries are kept, and
 * consecutive repeats of the same type are collapsed. Each remaining LogOn is then paired with the
 * first LogOff at or after it in the session. Start and end times are converted from the
 * configured zone to UTC.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ApplicationDataDLL;
using GarneRo.Core.Extensions;

namespace Server.Services.Stats.DeviceHistory
{
    public class DeviceHistorySanatizer : IDeviceHistorySanatizer
    {
        private readonly TimeZoneInfo _timeZoneInfo;

        public DeviceHistorySanatizer(TimeZoneInfo timeZoneInfo)
        {
            _timeZoneInfo = timeZoneInfo;
        }

        public IEnumerable<UserLogonTime> BuildUserLogonTimes(IEnumerable<DeviceHistoryLog> deviceHistoryLogs)
        {
            // GroupBy keeps input order within each session, which both the repeat collapsing and
            // the log-off search rely on. ToList runs the whole pipeline once.
            var userLogonTimes = deviceHistoryLogs.GroupBy(deviceHistory => deviceHistory.SessionId)
                .Where(deviceHistory => !string.IsNullOrEmpty(deviceHistory.Key))
                .Select(deviceHistories => deviceHistories.Where(
                    deviceHistory => deviceHistory.LogType == clsComputerLoggingV2.ComputerLogTypeV2.LogOn ||
                                     deviceHistory.LogType == clsComputerLoggingV2.ComputerLogTypeV2.LogOff)
                ).Select(NoSequentialSameLogType)
                .SelectMany(DeviceHistoryLogToUserLogonTime)
                .ToList();

            return userLogonTimes;
        }

        private IEnumerable<UserLogonTime> DeviceHistoryLogToUserLogonTime(IEnumerable<DeviceHistoryLog> session)
        {
            // Materialised because GenerateLogOffTime rescans the same list for every LogOn.
            var deviceHistoryLogs = session.ToList();

            return deviceHistoryLogs
                .Where(deviceHistoryLog => deviceHistoryLog.LogType == clsComputerLoggingV2.ComputerLogTypeV2.LogOn)
                .Select(deviceHistoryLog =>
                {
                    var logoffTime = GenerateLogOffTime(deviceHistoryLogs, deviceHistoryLog);

                    return new UserLogonTime
                    {
                        Username = deviceHistoryLog.Username,
                        Start = deviceHistoryLog.Date.ToUtc(_timeZoneInfo),
                        End = logoffTime?.ToUtc(_timeZoneInfo)
                    };
                });
        }

        private static DateTime? GenerateLogOffTime(IEnumerable<DeviceHistoryLog> deviceHistoryLogs,
            DeviceHistoryLog deviceHistoryLog)
        {
            // SkipWhile compares references to start the scan at this LogOn itself. The date check
            // then skips any LogOff that comes later in the list but carries an earlier timestamp.
            // Example: LogOn 09:00, LogOff 17:00, LogOn 18:00 gives 09:00–17:00 and 18:00 with no
            // end.
            return deviceHistoryLogs
                .SkipWhile(dhl => dhl != deviceHistoryLog)
                .FirstOrDefault(dhl =>
                    dhl.Date >= deviceHistoryLog.Date &&
                    dhl.LogType == clsComputerLoggingV2.ComputerLogTypeV2.LogOff)?.Date;
        }

        /// <summary>
        /// Keeps only the first entry of each run of equal LogType, comparing every entry with the
        /// one just before it in the input. For example, LogOn, LogOn, LogOff, LogOff, LogOn
        /// becomes LogOn, LogOff, LogOn. Empty input yields nothing.
        /// </summary>
        public IEnumerable<DeviceHistoryLog> NoSequentialSameLogType(IEnumerable<DeviceHistoryLog> inputLogs)
        {
            var deviceHistoryLogs = inputLogs.ToList();
            var last = deviceHistoryLogs.FirstOrDefault();
            if (last == null)
                yield break;
            yield return last;
            foreach (var logEntry in deviceHistoryLogs.Skip(1))
            {
                if (last.LogType != logEntry.LogType)
                {
                    yield return logEntry;
                }

                last = logEntry;
            }
        }
    }
}
