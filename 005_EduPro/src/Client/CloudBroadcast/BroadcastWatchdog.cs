using System;
using System.Timers;

namespace Client.CloudBroadcast
{
    public class BroadcastWatchdog : IBroadcastWatchdog
    {
        private readonly Timer _timer;
        private const int Interval = 30 * 60 * 1000;

        public BroadcastWatchdog(Action endBroadcast)
        {
            _timer = new Timer
            {
                Interval = Interval
            };

            _timer.Elapsed += (sender, args) => { endBroadcast(); };

            _timer.Enabled = true;
        }

        public void Reset()
        {
            _timer.Interval = Interval;
        }

        public void Dispose()
        {
            _timer?.Stop();
        }
    }
}
