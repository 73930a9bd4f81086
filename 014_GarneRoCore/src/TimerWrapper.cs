/*
 * Runs a repeating timer as a chain of one-shot firings. Start arms one firing after Period, and
 * once the TimerExpired handlers finish, the timer is armed again unless Stop has been called.
 * Handlers therefore never overlap, and the gap between firings is Period plus the time the
 * handlers take.
 */
using System;
using System.Threading;

namespace GarneRo.Core
{
    public class TimerWrapper : ITimerWrapper
    {
        private readonly Timer _timer;
        private bool _running = false;
        private readonly object _timerLock = new object();
        public TimeSpan Period { get; set; }

        public TimerWrapper(TimeSpan period)
        {
            Period = period;
            // A due time and period of -1 create the timer disarmed until Start is called.
            _timer = new Timer(o =>
                {
                    Expired();

                }, null, -1, -1);   
        }

        private int PeriodMs => (int)Period.TotalMilliseconds;

        public event Action TimerExpired;

        public void Start()
        {
            lock (_timerLock)
            {
                _timer.Change(PeriodMs,-1);
                _running = true;
            }    
        }

        public void Stop()
        {
            lock (_timerLock)
            {
                _timer.Change(-1, -1);
                _running = false;
            } 
        }

        private void Expired()
        {
            TimerExpired?.Invoke();
            // Re-arming runs Start, which reads Period again, so a changed Period applies from the
            // next firing.
            RequeueTimerIfRequired();
        }

        private void RequeueTimerIfRequired()
        {
            lock (_timerLock)
            {
                // Stop clears _running under the same lock, so a Stop issued while a handler runs
                // prevents re-arming.
                if (_running)
                {
                    Start();
                }
            }   
        }
        
    }
}
