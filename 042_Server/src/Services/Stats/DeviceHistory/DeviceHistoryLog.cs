/*
 * Turns one raw history log line into a typed record, returning null instead of throwing when the
 * line cannot be parsed, so callers can drop bad lines.
 */
using System;
using ApplicationDataDLL;

namespace Server.Services.Stats.DeviceHistory
{
    public class DeviceHistoryLog
    {
        public static DeviceHistoryLog BuildDeviceHistoryLogOrDefault(string logLine)
        {
            try
            {
                // Fields are split on the U+0001 control character and read by position: type
                // code, computer name, date, time, user name, seconds and session id. The date and
                // time fields are joined with a space before parsing.
                var splitLogLine = logLine.Split('\u0001');
                var deviceHistoryLog = new DeviceHistoryLog
                {
                    LogType = (clsComputerLoggingV2.ComputerLogTypeV2) int.Parse(splitLogLine[0]),
                    ComputerName = splitLogLine[1],
                    Date = DateTime.Parse(splitLogLine[2] + " " + splitLogLine[3]),
                    Username = splitLogLine[4],
                    Seconds = splitLogLine[5],
                    SessionId = splitLogLine[6]
                };

                return deviceHistoryLog;
            }
            catch (Exception)
            {
                // Every failure becomes null. This covers a null line, fewer than seven fields, a
                // non-numeric type code, or date text that DateTime.Parse rejects under the
                // current culture.
                return null;
            }
        }

        public clsComputerLoggingV2.ComputerLogTypeV2 LogType { get; set; }
        public string ComputerName { get; set; }
        public DateTime Date { get; set; }
        public string Username { get; set; }
        public string Seconds { get; set; }
        public string SessionId { get; set; }
    }
}
