using System;
using System.Timers;

namespace DataAccessLayer.Scheduling
{
    public class Scheduler : IDisposable
    {
        private Timer InternalTimer { get; set; }

        private double IntervalPeriod { get; set; }

        public Scheduler(double period)
        {
            IntervalPeriod = period;
            InternalTimer = new Timer(IntervalPeriod);
            InternalTimer.Elapsed += InternalTimer_Elapsed;
        }

        public void Start()
        {
            InternalTimer.Start();
        }

        public void Dispose()
        {
            if (InternalTimer != null)
            {
                InternalTimer.Dispose();
            }
        }

        private void InternalTimer_Elapsed(object sender, ElapsedEventArgs e)
        {
            Console.WriteLine("Timer hit {0}", e.SignalTime);
        }
    }
}
