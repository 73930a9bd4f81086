using System;

namespace GarneRo.Core.Extensions
{
    public static class DateTimeExtensions
    {
        public static DateTime FromUtc(this DateTime utcTime, TimeZoneInfo timeZone)
        {
            return TimeZoneInfo.ConvertTimeFromUtc(DateTime.SpecifyKind(utcTime, DateTimeKind.Unspecified), timeZone);
        }

        public static DateTime ToUtc(this DateTime time, TimeZoneInfo timeZone)
        {
            return TimeZoneInfo.ConvertTimeToUtc(DateTime.SpecifyKind(time, DateTimeKind.Unspecified), timeZone);
        }

        // A browser hands DateTime.MaxValue back shifted by its time zone or cut to whole milliseconds;
        // any time on the last day that DateTime holds stands for "never".
        public static DateTime FixSafariMaxTime(this DateTime time)
        {
            return time.Date == DateTime.MaxValue.Date ? DateTime.MaxValue : time;
        }
    }
}
