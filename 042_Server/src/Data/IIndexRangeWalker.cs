/*
 * Steps through index ranges: gives the next range, records the lowest index returned, and marks
 * when all data has been returned.
 */
using Data;

namespace Server.Data
{
    public interface IIndexRangeWalker
    {
        long LowestIndex { get; }

        IndexRange GetNextRange();

        void SetNextRange(long lowestIndexReturned);

        void AllDataReturned();

        string ToString();
    }
}
