/*
 * Whole minutes, truncated, from a fixed epoch to local now; virtual for overriding.
 */
using System;

namespace Server.Controllers
{
    public class TimeCalculator
    {
        const string EdProEpoch = "2008-11-01 00:00:00";

        public virtual int MinutesSinceEpoch() =>
            (int)(DateTime.Now - DateTime.Parse(EdProEpoch)).TotalMinutes;
    }

}
