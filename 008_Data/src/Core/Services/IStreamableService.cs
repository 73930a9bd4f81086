/*
 * Contract for paging a store: first get the IndexRange of items newer than a time, then fetch
 * itemCount items after an index, keyed by row ID or by common ID.
 */
using System;
using System.Collections.Generic;

namespace Data.Core.Services
{
    public interface IStreamableService
    {
        IndexRange GetIndexRangeForItemsNewerThan(DateTime dateTime);
        IEnumerable<T> GetNextSetOfItemsAfterIndex<T>(long index, int itemCount, long lowestIndex) where T : IEntity;

        IndexRange GetCommonIdRangeForItemsNewerThan(DateTime dateTime, long indexToStartFrom);
        IEnumerable<T> GetNextSetOfItemsAfterCommonId<T>(long index, int itemCount, long lowestIndex) where T : IEntity;
        DateTime LastModified { get; }
    }
}
