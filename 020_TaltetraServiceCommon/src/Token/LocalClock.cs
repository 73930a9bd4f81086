/*
 * Two IClock implementations: one returns local time through DateTime.Now, the other returns UTC
 * through DateTime.UtcNow.
 */
using System;

namespace Taltetra.Service.Common.Token
{
    public class LocalClock : IClock
    {
        public DateTime GetCurrentTime()
        {
            return DateTime.Now;
        }
    }

    public class UtcClock : IClock
    {
        public DateTime GetCurrentTime()
        {
            return DateTime.UtcNow;
        }
    }
}
