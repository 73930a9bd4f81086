/*
 * Walks an index range from its top end down to its Id, in chunks of at most the chunk size. Each
 * call to SetNextRange moves the next start one chunk lower and shrinks the remaining count.
 * GetNextRange returns null once that count reaches zero.
 */
using System;
using Data;

namespace Server.Data
{
    public class ReverseIndexRangeWalker : IIndexRangeWalker
    {
        private readonly int _chunkSize;
        private readonly IndexRange _range;

        public long LowestIndex => _range.Id;

        public ReverseIndexRangeWalker(IndexRange range, int chunkSize)
        {
            _chunkSize = chunkSize;
            _range = range;
            // Example: Id 100, ItemCount 250 and chunk 100 start at 250. After the caller reports
            // 250 as the lowest index, the next start is 150 with 150 left, then 100 with 50 left.
            _range.NextStartId = Math.Max(_range.Id + _range.ItemCount - _chunkSize, _range.Id);
        }
        
        public IndexRange GetNextRange()
        {
            if (_range.ItemCount <= 0)
                return null;

            return new IndexRange
            {
                Id = _range.NextStartId,
                ItemCount = Math.Min(_chunkSize, _range.ItemCount)
            };
        }

        public void SetNextRange(long lowestIndexReturned)
        {
            if (lowestIndexReturned - _chunkSize < _range.Id)
                _range.NextStartId = _range.Id;
            else
                _range.NextStartId = lowestIndexReturned - _chunkSize;

            _range.ItemCount = lowestIndexReturned - _range.Id;
        }

        public void AllDataReturned()
        {
            _range.ItemCount = 0;
        }

        public override string ToString()
        {
            return $"{nameof(_range)}: {_range}";
        }
    }
}
