/*
 * Keeps active broadcast sessions by id, so that a client joining a new broadcast leaves any older
 * one. Adding a broadcast first strips its clients from existing sessions, removing any session
 * left empty and stopping its timer. Update restarts a session's expiry countdown, and Remove
 * drops a session and stops its timer.
 */
using log4net;
using Server.Controllers;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;

namespace Server.CloudBroadcast
{
    public class BroadcastSessions : IBroadcastSessions
    {
        private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

        private readonly ConcurrentDictionary<string, BroadcastSession> _broadcasts =
            new ConcurrentDictionary<string, BroadcastSession>();

        public void Add(BroadcastDetails broadcastDetails, Action<BroadcastDetails> action)
        {
            // Sanitising runs before the add; otherwise the lookups could find the new session and
            // strip its own clients.
            SanitiseSessions(broadcastDetails);

            // If the id already exists, TryAdd keeps the existing session and the new one is not
            // stored.
            _broadcasts.TryAdd(broadcastDetails.BroadcastId, new BroadcastSession(broadcastDetails, action));
        }

        private void SanitiseSessions(BroadcastDetails broadcastDetails)
        {
            // The lookups are lazy, so each one sees earlier removals. Example: a new broadcast
            // for {1,2} while session A holds {1,2,3}. Client 1 maps to A, which shrinks to {3}
            // and stays. Client 2 then finds no session, and its empty id is skipped.
            foreach (var broadcastId in broadcastDetails.ClientIds.Select(GetBroadcastId).Where(c => !string.IsNullOrEmpty(c)))
            {
                var existingBroadcastSession = _broadcasts[broadcastId];
                existingBroadcastSession.SetClientIds(existingBroadcastSession.ClientIds().Except(broadcastDetails.ClientIds));
                if (!existingBroadcastSession.ClientIds().Any())
                {
                    Remove(broadcastId);
                }
            }
        }

        public void Remove(string broadcastId)
        {
            // Stopping the timer keeps a removed session's expiry action from firing later.
            _broadcasts.TryRemove(broadcastId, out var currentSession);
            currentSession?.StopTimer();
        }

        public void Update(string broadcastId)
        {
            _broadcasts.TryGetValue(broadcastId, out var currentSession);
            currentSession?.ResetTimer();
        }

        public string GetBroadcastId(int clientId)
        {
            // Returns "" rather than null when no session holds the client.
            return _broadcasts.Where(kvp => kvp.Value.ClientIds().Contains(clientId)).Select(kvp => kvp.Key).FirstOrDefault() ?? "";
        }

        public BroadcastDetails GetDetails(string broadcastId)
        {
            _broadcasts.TryGetValue(broadcastId, out var currentSession);
            // Returns a new details object with a copied id array, or null for an unknown id.
            return currentSession == null
                ? null
                : new BroadcastDetails
                {
                    BroadcastId = broadcastId,
                    ClientIds = currentSession.ClientIds().ToArray()
                };
        }

        public bool HasBroadcastId(string id)
        {
            return _broadcasts.ContainsKey(id);
        }
    }
}
