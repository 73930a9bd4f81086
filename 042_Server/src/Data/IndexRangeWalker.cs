using System;
using Data;

namespace Server.Data
{
    public class IndexRangeWalker : IIndexRangeWalker
    {
        private readonly int _chunkSize;
        private readonly IndexRange _range;

        public long LowestIndex => _range.Id;

        public IndexRangeWalker(IndexRange range, int chunkSize)
        {
            _chunkSize = chunkSize;
            _range = range;
            _range.NextStartId = _range.Id;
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
            _range.NextStartId += _chunkSize;
            _range.ItemCount -= _chunkSize;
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
