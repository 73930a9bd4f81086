/*
 * A timer with a settable period, started and stopped explicitly, signalling through TimerExpired.
 */
using System;

namespace GarneRo.Core
{
    public interface ITimerWrapper
    {
        event Action TimerExpired;
        TimeSpan Period { get; set; }
        void Start();
        void Stop();
    }
}
