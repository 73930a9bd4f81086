/*
 * Wraps another IDeviceLastInUseProvider with a per-client cache, so repeat lookups search only
 * history added since the previous lookup. A miss computes and stores the full result. A hit
 * searches again from the cache timestamp, or from the caller's start when that is earlier than
 * the cached start, and keeps the cached value when nothing new is found.
 */
using System;
using System.Collections.Concurrent;
using GarneRo.Core;

namespace Server.Controllers.Stats
{
    public class CachingDeviceLastInUseProvider : IDeviceLastInUseProvider
    {
        private readonly IDeviceLastInUseProvider _deviceLastInUseProvider;
        private readonly ITimeProvider _timeProvider;
        private readonly ConcurrentDictionary<int, CacheItem<DateTime>> _cache = new ConcurrentDictionary<int, CacheItem<DateTime>>();

        public CachingDeviceLastInUseProvider(IDeviceLastInUseProvider deviceLastInUseProvider, ITimeProvider timeProvider)
        {
            _deviceLastInUseProvider = deviceLastInUseProvider;
            _timeProvider = timeProvider;
        }

        public DateTime GetLastInUseTime(DateTime startOfSearch, int clientID)
        {
            CacheItem<DateTime> cacheItem;

            // On a miss the result is cached even when it is NoLastInUseTimeFound.
            if (!_cache.TryGetValue(clientID, out cacheItem))
            {
                var calculated = _deviceLastInUseProvider.GetLastInUseTime(startOfSearch, clientID);
                AddToCache(clientID, calculated, startOfSearch);
                return calculated;
            }

            var evaluationStart = DetermineStartOfSearchForRecalculation(startOfSearch, cacheItem);

            var calculatedValue = _deviceLastInUseProvider.GetLastInUseTime(evaluationStart, clientID);
            // A found time replaces the entry. Otherwise the cached time stands and the entry's
            // timestamp is not moved, so the next call searches from the same point again.
            if (calculatedValue != DeviceLastInUseProvider.NoLastInUseTimeFound)
            {
                AddToCache(clientID, calculatedValue, startOfSearch);
                return calculatedValue;
            }

            return cacheItem.Value;
        }

        /// <summary>
        /// Example: an entry stored at 10:00 for a search from 08:00. A call starting at 09:00
        /// searches from 10:00, while a call starting at 07:00 searches from 07:00 to cover the
        /// earlier gap.
        /// </summary>
        private static DateTime DetermineStartOfSearchForRecalculation(DateTime startOfSearch, CacheItem<DateTime> cacheItem)
        {
            var evaluationStart = cacheItem.TimeStamp;

            if (startOfSearch < cacheItem.StartOfSearch)
            {
                evaluationStart = startOfSearch;
            }

            return evaluationStart;
        }

        private void AddToCache(int clientID, DateTime newValue, DateTime startOfSearch)
        {
            var item = new CacheItem<DateTime>
            {
                Value = newValue,
                TimeStamp = _timeProvider.UtcNow,
                StartOfSearch = startOfSearch
            };

            // Concurrent calls for one client may both compute a value; whichever stores last
            // wins.
            _cache.AddOrUpdate(clientID, item, (key, oldValue) => item);
        }
    }
}
