/*
 * A cached value, when it was stored, and its search start.
 */
using System;

namespace Server.Controllers.Stats
{
    public class CacheItem<T>
    {
        public T Value;
        public DateTime TimeStamp;
        public DateTime StartOfSearch;
    }
}
