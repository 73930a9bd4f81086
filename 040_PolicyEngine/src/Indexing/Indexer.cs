/*
 * Builds an index by splitting text into words and normalising each word.
 */
using System.Linq;

namespace PolicyEngine.Indexing
{
    public class Indexer : IIndexer
    {
        public IIndex<string> Index(string text)
        {
            return new Index(IcuWordSplitter.Split(text).Select(IcuStringNormaliser.Normalise));
        }
    }
}
