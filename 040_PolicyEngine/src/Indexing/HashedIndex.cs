/*
 * Wraps a plain-word index in salted HashedString terms and searches it for phrases. Position i of
 * the hashed list corresponds to position i of the wrapped index, so Search can report the plain
 * words it found.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace PolicyEngine.Indexing
{
    public class HashedIndex : IIndex<ITermString>
    {
        private readonly IIndex<string> _index;
        private readonly List<ITermString> _words;

        public ILookup<ITermString, int> IndexedWords { get; private set; }

        public IEnumerable<ITermString> Words
        {
            get { return _words; }
        }

        public ITermString this[int index]
        {
            get { return _words[index]; }
        }

        public IEnumerable<int> this[ITermString word]
        {
            get { return IndexedWords[word]; }
        }

        public HashedIndex(IIndex<string> index, byte[] salt)
        {
            _index = index;
            _words = index.Words.Select(word => new HashedString(word, salt)).Cast<ITermString>().ToList();
            // Maps each hashed term to all of its positions, relying on the term type's Equals and
            // GetHashCode to find equal terms.
            IndexedWords = _words.Select((word, idx) => new {Word = word, Index = idx}).
                ToLookup(t => t.Word, t => t.Index);
        }

        /// <summary>
        /// Returns null if any word is absent, the words are not adjacent, or no word is checked at
        /// all. Example: text 'red big red car', search 'red car': red gives {0,2}, car gives {3},
        /// and {0,2}+1 = {1,3} meets {3}, so 'red car' is returned.
        /// </summary>
        public string Search(IEnumerable<ITermString> words)
        {
            var indices = Enumerable.Empty<int>();
            string matchString = null;
            foreach (var word in words.Where(word => word.GetType() != typeof (EncryptedString)))
            {
                var matching = IndexedWords[word];
                if (!matching.Any())
                    return null;

                if (indices.Any())
                {
                    var sequential = matching.Intersect(indices.Select(pi => pi + 1));
                    if (!sequential.Any())
                        return null;

                    indices = sequential;
                    matchString = string.Concat(matchString, " ", _index[sequential.First()]);
                }
                else
                {
                    indices = matching;
                    matchString += _index[matching.First()];
                }
            }
            return matchString;
        }
    }
}
