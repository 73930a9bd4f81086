using System;

namespace WebsocketProxy.Utilities;

public static class Time
{
    /// <summary>
    /// Minutes since the last Sunday midnight (local time), the unit the group policy schedules use.
    /// </summary>
    public static int MinutesSinceSundayMidnight()
    {
        DateTime now = DateTime.Now;
        return (int)now.DayOfWeek * 24 * 60 + now.Hour * 60 + now.Minute;
    }
}
