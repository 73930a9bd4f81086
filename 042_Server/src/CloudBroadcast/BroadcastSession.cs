/*
 * Tracks one broadcast's client ids and a one-shot two-minute timer. When the timer expires
 * without being reset, it invokes the given action with the broadcast details.
 */
using Server.Controllers;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Timers;

namespace Server.CloudBroadcast
{
    public class BroadcastSession
    {
        private readonly BroadcastDetails _broadcastDetails;
        private const int Interval = 120000; //2 minutes

        private readonly Timer _timer;

        public BroadcastSession(BroadcastDetails broadcastDetails, Action<BroadcastDetails> action)
        {
            _broadcastDetails = broadcastDetails;
            // With AutoReset false, each countdown raises Elapsed at most once.
            _timer = new Timer {Interval = Interval, AutoReset = false, Enabled = true};
            _timer.Elapsed += (sender, args) => action.Invoke(broadcastDetails);
            _timer.Start();
        }
        
        public void ResetTimer()
        {
            // Assigning Interval to a running System.Timers.Timer restarts its countdown. Each
            // reset therefore pushes expiry a full two minutes out.
            _timer.Interval = Interval;
        }

        public void StopTimer()
        {
            _timer.Stop();
        }
        
        public IEnumerable<int> ClientIds()
        {
            return _broadcastDetails.ClientIds;
        }

        public void SetClientIds(IEnumerable<int> clientIds)
        {
            // Replaces the ids on the details object passed to the constructor. The timer's action
            // receives that same object, so it sees the new list.
            _broadcastDetails.ClientIds = clientIds.ToArray();
        }
    }
}
