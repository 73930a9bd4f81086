/*
 * Contract for a timer with a settable period, start and stop, and an expiry event.
 */
using System;

namespace DataBrokerClient.Client
{
    public interface ITimerWrapper
    {
        event Action TimerExpired;
        TimeSpan Period { get; set; }
        void Start();
        void Stop();
    }
}
