/*
 * Keeps a set of entries, each lapsing a fixed time after it is stored, using a supplied time
 * source and equality comparer. Storing an entry again pushes its expiry forward. Each presence
 * check first removes every lapsed entry. One lock guards the dictionary. ExpireOldEntries takes
 * the same lock again, which works because Monitor locks are re-entrant on the same thread.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using GarneRo.Core;

namespace msm.Services
{
    public class ExpiringDataSet<TK> : IExpiringDataSet<TK> where TK : class
    {
        private readonly ITimeProvider _provider;
        private readonly Dictionary<TK, DateTime> _identityStore;
        private readonly TimeSpan _expiryTime;
        private readonly object _identityStoreLock = new object();

        public ExpiringDataSet(ITimeProvider provider, TimeSpan expiryTime, IEqualityComparer<TK> comparer)
        {
            _provider = provider;
            _expiryTime = expiryTime;
            _identityStore = new Dictionary<TK, DateTime>(comparer);
        }

        public void StoreEntry(TK entry)
        {
            lock (_identityStoreLock)
            {
                // Expiry is kept as an absolute time: an entry stored at 10:00 with a 5-minute
                // expiry lapses at 10:05.
                _identityStore[entry] = _provider.UtcNow + _expiryTime;
            }
        }

        public bool CheckEntryAlreadyPresent(TK entry)
        {
            lock (_identityStoreLock)
            {
                ExpireOldEntries();
                // An entry whose expiry is not after now counts as absent, even if it is still in
                // the dictionary.
                if (_identityStore.ContainsKey(entry) && _identityStore[entry] > _provider.UtcNow)
                {
                    return true;
                }
                return false;
            }
        }

        private void ExpireOldEntries()
        {
            lock (_identityStoreLock)
            {
                // Keys are copied to a list first because removing from a dictionary while
                // enumerating it throws.
                foreach (var key in _identityStore.Where(kv => kv.Value <= _provider.UtcNow).Select(k => k.Key).ToList())
                {
                    _identityStore.Remove(key);
                }
            }
        }
    }
}
