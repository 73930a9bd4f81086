using System;
using System.Timers;

namespace Client.CloudBroadcast
{
    public class TimeoutHandler
    {
        private readonly Timer _timer;
        private readonly int _timeout;

        public TimeoutHandler(int timeout, Action onTimeout)
        {
            _timeout = timeout;
            _timer = new Timer(timeout) {Enabled = true, AutoReset = false};
            _timer.Elapsed += (sender, args) =>
            {
                _timer.Stop();
                onTimeout();
            };
            _timer.Start();
        }
        
        public void ResetTimeout()
        {
            _timer.Interval = _timeout;
        }
    }
}
