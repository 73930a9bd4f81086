/*
 * Stores words in their original order, together with a lookup from each word to every position it
 * occupies.
 */
using System.Collections.Generic;
using System.Linq;

namespace PolicyEngine.Indexing
{
    public class Index : IIndex<string>
    {
        private readonly IList<string> _words;

        public ILookup<string, int> IndexedWords { get; private set; }

        public IEnumerable<string> Words
        {
            get { return _words; }
        }

        public string this[int index]
        {
            get { return _words[index]; }
        }

        public IEnumerable<int> this[string word]
        {
            get { return IndexedWords[word]; }
        }


        public Index(IEnumerable<string> words)
        {
            _words = new List<string>(words);

            // Duplicate words keep all their positions: 'a b a' maps a to {0,2} and b to {1}, and
            // a word that is absent yields an empty sequence.
            IndexedWords = _words.Select((word, index) => new { Word = word, Index = index }).
                ToLookup(t => t.Word, t => t.Index);
        }
    }
}
