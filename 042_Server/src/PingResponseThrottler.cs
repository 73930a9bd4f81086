/*
 * Decides whether to withhold a ping reply from a client, using a sliding time window. At most a
 * set number of replies are allowed within the window, and each allowed reply records its time.
 * Mobile clients are never throttled. Every other client is throttled while MessageTask reports
 * the outbound queue overloaded. The list of reply times is shared across threads under a lock.
 */
using System;
using System.Collections.Generic;
using System.Reflection;
using ApplicationDataDLL;
using GarneRo.Core;
using log4net;
using Server.Services;

namespace Server
{
    public class PingResponseThrottler
    {
        private readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);
        private readonly uint _maxClients;
        private readonly TimeSpan _timeWindow;
        private readonly ITimeProvider _provider;
        private readonly object _queueLock = new object();
        private readonly List<DateTime> _queue = new List<DateTime>();

        public PingResponseThrottler(uint maxClients, TimeSpan timeWindow, ITimeProvider provider)
        {
            _maxClients = maxClients;
            _timeWindow = timeWindow;
            _provider = provider;
        }

        public bool ShouldThrottle(IClient client)
        {
            if (client.TypeOfClient == ClientType.Mobile)
            {
                // Do not throttle mobiles
                return false;
            }

            // Overload is checked before the window, and a ping throttled here takes no slot.
            if (MessageTask.IsPendingOutboundQueueOverloaded())
            {
                Log.WarnFormat("Queue overloaded, throttling ping for client ID: {0}  Name: {1}", client.ID, client.UserName);
                return true;
            }
            lock (_queueLock)
            {
                var endOfTimeWindow = _provider.UtcNow;
                var startOfTimeWindow = endOfTimeWindow - _timeWindow;

                // Clean out old times that are before the start of the time window
                _queue.RemoveAll(time => time < startOfTimeWindow);

                // Example: with a limit of 10 and a 5-second window, an eleventh ping within 5
                // seconds is throttled until the oldest recorded time falls out of the window. A
                // limit of 0 throttles every non-mobile ping.
                if (_queue.Count >= _maxClients)
                {
                    Log.WarnFormat("Count exceeded, throttling ping for client ID: {0}  Name: {1}", client.ID, client.UserName);
                    return true;
                }

                // Reserve a slot for this client using the current time
                _queue.Add(_provider.UtcNow);
                return false;
            }
        }
    }
}
