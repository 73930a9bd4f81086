/*
 * Splits text into ICU word segments, keeping only those tagged as numbers, letters, kana or
 * ideographs, so spaces and punctuation are not returned.
 */
using System.Collections.Generic;
using Icu;

namespace PolicyEngine.Indexing
{
    public class IcuWordSplitter
    {
        public static IEnumerable<string> Split(string text)
        {
            return BreakIterator.BreakWords(text,
                BreakIterator.WordBreakType.Number | BreakIterator.WordBreakType.Letter |
                BreakIterator.WordBreakType.Kana | BreakIterator.WordBreakType.Ideo);
        }
    }
}
