/*
 * Wraps a threading timer as a one-shot that rearms itself. Start arms it for one Period, and each
 * expiry raises TimerExpired and then arms it again. The next tick is therefore scheduled only
 * after the handlers return, and it uses any changed Period.
 */
using System;
using System.Threading;

namespace DataBrokerClient.Client
{
    public class TimerWrapper : ITimerWrapper
    {
        /// <summary>
        /// -1 means infinite to Timer.Change, which disables the timer.
        /// </summary>
        private const int DisabledTimespanMs = -1;

        public event Action TimerExpired;
        private readonly Timer _timer;

        public TimerWrapper(TimeSpan period)
        {
            Period = period;
            _timer = new Timer(o => Expired(), null, DisabledTimespanMs, DisabledTimespanMs);
        }

        public TimeSpan Period { get; set; }

        /// <summary>
        /// The period is cut to whole milliseconds; for example, 1.5 ms arms the timer for 1 ms.
        /// </summary>
        private int PeriodMs => (int) Period.TotalMilliseconds;

        public void Start()
        {
            _timer.Change(PeriodMs, DisabledTimespanMs);
        }

        public void Stop()
        {
            _timer.Change(DisabledTimespanMs, DisabledTimespanMs);
        }

        private void Expired()
        {
            TimerExpired?.Invoke();

            Start();
        }
    }
}
