/*
 * Streams entities of type T from several database services as one lazy sequence, oldest-first or
 * newest-first as the config chooses. Services are visited in LastModified order. For each one an
 * index range is fetched, capped and walked in chunks, and each chunk is handed to a per-service
 * SanitisedChunkProvider. The provider keeps the last three chunks, resolves duplicates across
 * them and applies the transform factory's per-database action. It releases only items past the
 * last index it returned, then flushes the rest once the walker stops.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using log4net;
using System.Reflection;
using System.Runtime.CompilerServices;
using Data;
using Data.Core.Services;
using Data.Models;

namespace Server.Data
{
    public class StreamableDataSource<T> where T : IEntity, ICommonIdEntity
    {
        private readonly IEnumerable<IStreamableService> _services;
        private readonly int _maxFetchedItems;
        private SanitisedChunkProvider _chunkSanitiser;
        /// <summary>
        /// Running count of rows fetched from every service, including rows never yielded. It is
        /// only logged and used for the discarded count at the end.
        /// </summary>
        private long _totalDbItems;
        private readonly ITransformFactory _transformFactory;
        private readonly StreamableDataSourceConfig _config;

        private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);
        private static readonly ILog InsightDataQueryLog = LogManager.GetLogger("InsightDataQueryLogger");

        public StreamableDataSource(IEnumerable<IStreamableService> services, int itemCount,
            ITransformFactory transformFactory, StreamableDataSourceConfig config)
        {
            // Services are visited by LastModified, newest first when streaming newest-first.
            _services = OrderServices(config, services);
            _maxFetchedItems = itemCount;
            _transformFactory = transformFactory;
            _config = config;
        }

        /// <summary>
        /// This is a lazy iterator: no service is queried until the caller enumerates, and later
        /// chunks are fetched only as earlier items are consumed. indexToStartFrom reaches the
        /// services only in common-id mode.
        /// </summary>
        public IEnumerable<T> GetItemsNewerThan(DateTime dateTime, long indexToStartFrom = -1)
        {
            long itemsReturned = 0;
            var dbIndex = 0;
            Log.InfoFormat("Beginning to stream data for source: {0}", typeof(T).Name);

            foreach (var service in _services)
            {
                // A fresh provider is made per service, so queued chunks and the last returned
                // index never carry over between databases. dbIndex counts 0, 1, 2 in service
                // order and selects the id offset the transform applies.
                _chunkSanitiser = new SanitisedChunkProvider(dbIndex++, _transformFactory, _config);

                var range = GetRangeForItemsNewerThan(dateTime, service, indexToStartFrom);

                // Each service contributes at most 1,000,000 rows; larger ranges are truncated
                // before walking.
                const int MaxLimitPerDb = 1000 * 1000; // 1000K
                if (range.ItemCount > MaxLimitPerDb)
                {
                    Log.InfoFormat("Limiting source {0} from {1} to {2} DB rows.", typeof(T).Name, range.ItemCount, MaxLimitPerDb);
                    range.ItemCount = MaxLimitPerDb;
                }

                var rangeWalker = CreateIndexRangeWalker(range);
                // Priming fetch: the first chunk enters the provider before anything is released.
                // Each loop pass below then adds a chunk before releasing from the oldest queued
                // one, so a newer chunk is always present for duplicate resolution. The return
                // value is ignored; the loop's own call decides whether to continue.
                GiveNextChunkToSanitiser(service, rangeWalker);

                while (GiveNextChunkToSanitiser(service, rangeWalker))
                {
                    var filteredChunk = _chunkSanitiser.GetChunk();
                    // Items are sorted after the merge action has run, so the sort sees offset
                    // ids. The offset is the same for the whole chunk, so relative order is kept.
                    var dbItems = OrderItems(_config, filteredChunk).ToList();

                    foreach (var dbItem in dbItems)
                    {
                        yield return dbItem;
                        itemsReturned++;
                    }

                    if (dbItems.Any())
                    {
                        InsightDataQueryLog.InfoFormat("Source: {0}, DB {1} returned {2} records, total so far: {3}, total in DB: {4}",
                            typeof(T).Name, dbIndex, dbItems.Count, itemsReturned, _totalDbItems);
                    }
                }

                // Once the walker stops, Flush releases every resolved item past the last returned
                // index, including items from newer queued chunks that GetChunk's oldest-chunk
                // window never reached.
                var flushedItems = _chunkSanitiser.Flush();
                var flushedDbItems = OrderItems(_config, flushedItems).ToList();

                foreach (var dbItem in flushedDbItems)
                {
                    yield return dbItem;
                    itemsReturned++;
                }

                if (flushedDbItems.Any())
                {
                    InsightDataQueryLog.InfoFormat("Source: {0}, DB {1} returned {2} records, total so far: {3}, total in DB: {4}",
                        typeof(T).Name, dbIndex, flushedDbItems.Count, itemsReturned, _totalDbItems);
                }
            }
            
            // The discarded figure is rows fetched minus rows yielded.
            Log.InfoFormat("Source: {0} completed, returned: {1} records in total of {2} DB items, {3} were discarded",
                typeof(T).Name, itemsReturned, _totalDbItems, _totalDbItems - itemsReturned);
        }

        private IndexRange GetRangeForItemsNewerThan(DateTime dateTime, IStreamableService service, long indexToStartFrom)
        {
            if (_config.RetrieveItemsByCommonId)
                return service.GetCommonIdRangeForItemsNewerThan(dateTime, indexToStartFrom);
            
            return service.GetIndexRangeForItemsNewerThan(dateTime);
        }

        private IIndexRangeWalker CreateIndexRangeWalker(IndexRange range)
        {
            // Newest-first streaming walks each range downward; otherwise the forward
            // IndexRangeWalker is used. Both use the chunk size given at construction.
            if (_config.StreamInNewestFirstOrder)
                return new ReverseIndexRangeWalker(range, _maxFetchedItems);

            return new IndexRangeWalker(range, _maxFetchedItems);
        }

        private static IEnumerable<IStreamableService> OrderServices(StreamableDataSourceConfig config, IEnumerable<IStreamableService> services)
        {
            if (config.StreamInNewestFirstOrder)
                return services.OrderByDescending(x => x.LastModified);

            return services.OrderBy(x => x.LastModified);
        }

        private static IEnumerable<T> OrderItems(StreamableDataSourceConfig config, IEnumerable<T> chunkedItems)
        {
            if (config.StreamInNewestFirstOrder)
            {
                return config.StreamInCommonIdOrder
                    ? chunkedItems.OrderByDescending(x => x.CommonId)
                    : chunkedItems.OrderByDescending(x => x.Id);
            }

            return config.StreamInCommonIdOrder
                ? chunkedItems.OrderBy(x => x.CommonId)
                : chunkedItems.OrderBy(x => x.Id);
        }

        /// <summary>
        /// Fetches the walker's next range into the provider. It returns false when the walker has
        /// no range left or a fetch comes back empty; an empty fetch also marks the walker as done.
        /// </summary>
        private bool GiveNextChunkToSanitiser(IStreamableService service, IIndexRangeWalker rangeWalker)
        {
            var nextRange = rangeWalker.GetNextRange();
            if (nextRange == null)
                return false;

            var dbItems = RetrieveItems(service, rangeWalker, nextRange);
            _totalDbItems += dbItems.Count;
            _chunkSanitiser.GiveChunk(dbItems);
            
            if (!dbItems.Any())
            {
                rangeWalker.AllDataReturned();
                
                return false;
            }
            
            // A service may return a chunk in either id direction, so the smaller of the first and
            // last ids is taken. Items 349 down to 250, or 250 up to 349, both give 250 for the
            // walker to place the next range.
            var nextLowestIndex = Math.Min(GetIdForItemRetrieval(dbItems.First()), GetIdForItemRetrieval(dbItems.Last()));
            
            rangeWalker.SetNextRange(nextLowestIndex);
            
            return true;
        }

        private List<T> RetrieveItems(IStreamableService service, IIndexRangeWalker rangeWalker, IndexRange range)
        {
            if (_config.RetrieveItemsByCommonId)
                return service.GetNextSetOfItemsAfterCommonId<T>(range.Id, (int) range.ItemCount, rangeWalker.LowestIndex).ToList();
            
            return service.GetNextSetOfItemsAfterIndex<T>(range.Id, (int) range.ItemCount, rangeWalker.LowestIndex).ToList();
        }

        private long GetIdForItemRetrieval(T item)
        {
            return _config.RetrieveItemsByCommonId ? item.CommonId : item.Id;
        }

        /// <summary>
        /// Per-service buffer between raw fetched chunks and released items. It holds up to
        /// MaxChunks chunks so duplicates can be resolved across neighbouring chunks before
        /// anything is yielded.
        /// </summary>
        private class SanitisedChunkProvider
        {
            private const int MaxChunks = 3;
            private const long LastReturnedIndexNotSet = 0;

            private readonly Queue<IEnumerable<T>> _chunks = new Queue<IEnumerable<T>>();
            private IEnumerable<T> _resolvedItems;
            private Action<IEntity> _mergeAction;
            /// <summary>
            /// Caches each item's retrieval id (CommonId or Id), keyed by object identity, the
            /// first time it is read. The merge action later adds a database offset to Id and
            /// CommonId in place, so comparisons with chunk bounds and _lastReturnedIndex must use
            /// these cached original values.
            /// </summary>
            private readonly ConditionalWeakTable<object, object> _rawIds = new ConditionalWeakTable<object, object>();

            private long _lastReturnedIndex;
            private readonly int _dbIndex;
            private readonly ITransformFactory _transformFactory;
            private readonly StreamableDataSourceConfig _config;
            public long TotalItems { get; private set; }

            public SanitisedChunkProvider(int dbIndex, ITransformFactory transformFactory, StreamableDataSourceConfig config)
            {
                _dbIndex = dbIndex;
                _transformFactory = transformFactory;
                _config = config;
            }
            
            public void GiveChunk(IReadOnlyCollection<T> dbItems)
            {
                // Dequeuing before enqueuing keeps at most three chunks. This also happens for an
                // empty fetch, which then adds nothing.
                if (_chunks.Count == MaxChunks)
                    _chunks.Dequeue();

                TotalItems += dbItems.Count;

                if (!dbItems.Any())
                {
                   return;    
                } 
                
                var chunk = dbItems.OrderBy(x => x.Id).ToList();
                // Reads every item's retrieval id now, filling _rawIds before any merge action can
                // shift the ids.
                chunk.ForEach(x => GetIdForItemRetrieval(x));

                // The merge action is picked from the first item of the latest non-empty chunk and
                // replaces the previous one.
                _mergeAction = _transformFactory.GetActionForEntityType(chunk.FirstOrDefault(), _dbIndex);
                
                _chunks.Enqueue(chunk);
                // Resolution reruns over all queued chunks on every non-empty fetch, so
                // _resolvedItems tracks the current queue.
                _resolvedItems = ResolveDuplicates(_chunks.SelectMany(x => x).ToList());
            }

            public IEnumerable<T> GetChunk()
            {
                // Releases resolved items whose original id lies between the first and last item
                // of the oldest queued chunk and that are still due. Chunks are sorted by Id, so
                // in common-id mode these bounds are the common ids of the lowest-Id and
                // highest-Id items. The boundary of what was released becomes _lastReturnedIndex.
                return GetFilteredChunk(x => GetIdForItemRetrieval(x) >= GetIdForItemRetrieval(_chunks.First().First()) 
                                             && GetIdForItemRetrieval(x) <= GetIdForItemRetrieval(_chunks.First().Last()) && IsReadyToReturn(x))
                    .IfAnyDo(chunk => _lastReturnedIndex = LastReturnedIndexForChunk(chunk));
            }
            
            public IEnumerable<T> Flush()
            {
                // Flush ignores chunk bounds and releases every resolved item that is still due.
                return GetFilteredChunk(IsReadyToReturn);
            }
            
            private bool IsReadyToReturn(T x)
            {
                // Until something has been released, every item counts as due.
                return _lastReturnedIndex == LastReturnedIndexNotSet || IndexIsDue(x);
            }

            private bool IndexIsDue(T x)
            {
                // Example: going forward with _lastReturnedIndex 349, id 350 is due and 349 is
                // not. Newest-first with 250, only ids below 250 are due.
                return _config.StreamInNewestFirstOrder ? GetIdForItemRetrieval(x) < _lastReturnedIndex : GetIdForItemRetrieval(x) > _lastReturnedIndex;
            }

            private long LastReturnedIndexForChunk(IEnumerable<T> chunk)
            {
                // The boundary is the first released item for newest-first and the last released
                // item otherwise, taken in the released chunk's order.
                return _config.StreamInNewestFirstOrder ? GetIdForItemRetrieval(chunk.First()) : GetIdForItemRetrieval(chunk.Last());
            }
            
            private IEnumerable<T> GetFilteredChunk(Predicate<T> filterFunction)
            {
                var filterChunk = _chunks.Any()
                    ? _resolvedItems.Where(x => filterFunction.Invoke(x)).ToList()
                    : new List<T>();

                // Applies the current merge action in place, so each released item's ids change as
                // it leaves here.
                filterChunk.ForEach(x => _mergeAction(x));

                return filterChunk;
            }

            private static IEnumerable<T> ResolveDuplicates(IReadOnlyCollection<T> dbItems)
            {
                // An empty list, or one starting with null, bypasses DuplicateEntityResolver.
                // Otherwise all queued items go through it with a DuplicateEntryRemover, and the
                // result is materialised.
                return dbItems.FirstOrDefault() != null
                    ? DuplicateEntityResolver.Resolve(dbItems.Cast<ICommonIdEntity>(), new DuplicateEntryRemover()).Cast<T>().ToList()
                    : dbItems;
            }
            
            private long GetIdForItemRetrieval(T item)
            {
                return (long)_rawIds.GetValue(item, x => _config.RetrieveItemsByCommonId ? item.CommonId : item.Id);
            }
        }
    }
}
