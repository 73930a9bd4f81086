/*
 * Keeps broadcast sessions by id: adds them with an action, updates or removes them, and maps a
 * client id to its broadcast id.
 */
using System;
using Server.Controllers;

namespace Server.CloudBroadcast
{
    public interface IBroadcastSessions
    {
        void Add(BroadcastDetails broadcastDetails, Action<BroadcastDetails> action);
        void Remove(string broadcastId);
        void Update(string broadcastId);
        string GetBroadcastId(int clientId);
        BroadcastDetails GetDetails(string broadcastId);
    }
}
