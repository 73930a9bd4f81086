/*
 * Contract for a word index: the words in order, positions looked up by word, and a word looked up
 * by position.
 */
using System.Collections.Generic;
using System.Linq;

namespace PolicyEngine.Indexing
{
    public interface IIndex<TKey>
    {
        ILookup<TKey, int> IndexedWords { get; }
        IEnumerable<TKey> Words { get; }
        TKey this[int index] { get; }
        IEnumerable<int> this[TKey key] { get; }
    }
}
