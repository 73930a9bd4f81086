/*
 * Creates a new TimerWrapper on each call through ITimerWrapperFactory; each timer stays stopped
 * until Start.
 */
using System;

namespace GarneRo.Core
{
    public class TimerWrapperFactory : ITimerWrapperFactory
    {
        public ITimerWrapper CreateTimer(TimeSpan period)
        {
            return new TimerWrapper(period);
        }
    }
}
