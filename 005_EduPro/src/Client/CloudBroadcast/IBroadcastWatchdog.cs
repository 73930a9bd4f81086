using System;
using System.Timers;

namespace Client.CloudBroadcast
{
    public interface IBroadcastWatchdog : IDisposable
    {
        void Reset();
    }
}
