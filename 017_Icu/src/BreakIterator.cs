/*
 * Splits text into word-boundary segments with a native ICU word break iterator, and keeps each
 * segment whose rule status falls in a category the caller selected. BreakWords copies the string
 * into unmanaged UTF-16 memory and opens the iterator over it. It then walks pairs of boundaries
 * and asks IncludeWord about each segment, and IncludeWord tests the status against one half-open
 * range per flag through IsInRange. The finally block closes the iterator before freeing the copy,
 * because the iterator reads that copy in place.
 */
using System.Collections.Generic;
using System.Runtime.InteropServices;
using Icu.PInvoke;

namespace Icu
{
    public static class BreakIterator
    {
        /// <summary>
        /// Each flag selects one rule-status range. All also keeps None segments such as spaces and
        /// punctuation, while WordLetter (4|8|16 = 28) keeps only letter, kana and ideographic
        /// words.
        /// </summary>
        [System.Flags]
        public enum WordBreakType
        {
            None = 1 << 0,
            Number = 1 << 1,
            Letter = 1 << 2,
            Kana = 1 << 3,
            Ideo = 1 << 4,
            All = None | Number | Letter | Kana | Ideo,
            WordAny = Number | Letter | Kana | Ideo,
            WordLetter = Letter | Kana | Ideo
        }

        public static IEnumerable<string> BreakWords(string text, WordBreakType breakType = WordBreakType.All)
        {
            var words = new List<string>();

            var bi = System.IntPtr.Zero;
            var str = System.IntPtr.Zero;

            try
            {
                str = Marshal.StringToHGlobalUni(text);
                UErrorCode errorCode;
                bi = ubrk.ubrk_open_57(ubrk.UBreakIteratorType.UBRK_WORD, null, str, text.Length, out errorCode);
                // Only codes above U_ZERO_ERROR throw, so ICU warnings, which sort below it, let
                // the call go on.
                if (errorCode > UErrorCode.U_ZERO_ERROR)
                {
                    throw new System.Exception(string.Format("Error on ubrk_open, error: '{0}'", errorCode));
                }

                var start = ubrk.ubrk_first_57(bi);
                var end = ubrk.ubrk_next_57(bi);

                // Offsets are UTF-16 code units, matching .NET string indices, so Substring can
                // use them directly.
                while (end != ubrk.UBRK_DONE)
                {
                    // The status belongs to the boundary just reached at end, so it describes the
                    // segment from start to end.
                    if (IncludeWord(ubrk.ubrk_getRuleStatus_57(bi), breakType))
                    {
                        words.Add(text.Substring(start, end - start));
                    }

                    start = end;
                    end = ubrk.ubrk_next_57(bi);
                }
            }
            finally
            {
                if (bi != System.IntPtr.Zero)
                {
                    ubrk.ubrk_close_57(bi);
                }

                Marshal.FreeHGlobal(str);
            }

            return words;
        }

        private static bool IsInRange(int result, WordBreakType breakType, WordBreakType breakTypeFilter, ubrk.UWordBreak min, ubrk.UWordBreak max)
        {
            // Ranges are half-open, [min, max), and are tested only when every bit of the filter
            // is set in breakType.
            return (breakType & breakTypeFilter) == breakTypeFilter && result >= (int)min && result < (int)max;
        }

        private static bool IncludeWord(int result, WordBreakType breakType)
        {
            return IsInRange(result, breakType, WordBreakType.None, ubrk.UWordBreak.UBRK_WORD_NONE, ubrk.UWordBreak.UBRK_WORD_NONE_LIMIT) ||
                   IsInRange(result, breakType, WordBreakType.Number, ubrk.UWordBreak.UBRK_WORD_NONE_LIMIT, ubrk.UWordBreak.UBRK_WORD_NUMBER_LIMIT) ||
                   IsInRange(result, breakType, WordBreakType.Letter, ubrk.UWordBreak.UBRK_WORD_NUMBER_LIMIT, ubrk.UWordBreak.UBRK_WORD_LETTER_LIMIT) ||
                   IsInRange(result, breakType, WordBreakType.Kana,ubrk.UWordBreak.UBRK_WORD_LETTER_LIMIT, ubrk.UWordBreak.UBRK_WORD_KANA_LIMIT) ||
                   IsInRange(result, breakType, WordBreakType.Ideo, ubrk.UWordBreak.UBRK_WORD_KANA_LIMIT, ubrk.UWordBreak.UBRK_WORD_IDEO_LIMIT);

        }
    }
}
