/*
 * Creates timers, each given its period up front.
 */
using System;

namespace GarneRo.Core
{
    public interface ITimerWrapperFactory
    {
        ITimerWrapper CreateTimer(TimeSpan period);
    }
}
