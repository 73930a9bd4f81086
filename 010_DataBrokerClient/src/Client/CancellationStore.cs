/*
 * Keeps one cancellation source per request ID behind a single lock, so the token handed out for
 * an ID and a later Cancel for that ID act on the same source. The expected order is BuildToken,
 * then any number of Cancel calls, then RemoveRequest, which only drops the entry from the
 * dictionary.
 */
using System.Collections.Generic;
using System.Threading;

namespace DataBrokerClient.Client
{
    public class CancellationStore : ICancellationStore
    {
        private readonly Dictionary<string, CancellationTokenSource> _store;
        private readonly object _storeLock;


        public CancellationStore()
        {
            _store = new Dictionary<string, CancellationTokenSource>();
            _storeLock = new object();
        }

        /// <summary>
        /// Repeated calls with the same ID return tokens of the same source until RemoveRequest
        /// drops it, so a cancelled ID stays cancelled until then.
        /// </summary>
        public CancellationToken BuildToken(string requestId)
        {
            lock (_storeLock)
            {
                if (_store.ContainsKey(requestId))
                {
                    return _store[requestId].Token;
                }
                var tokenSource = new CancellationTokenSource();
                _store.Add(requestId, tokenSource);
                return tokenSource.Token;
            }
        }

        public void Cancel(string requestID)
        {
            lock (_storeLock)
            {
                CancellationTokenSource tokenSource;
                // An unknown or already removed ID is silently ignored.
                if (_store.TryGetValue(requestID, out tokenSource))
                {
                    tokenSource.Cancel();
                }
            }
        }

        public void RemoveRequest(string requestID)
        {
            lock (_storeLock)
            {
                _store.Remove(requestID);
            }
        }
    }
}
