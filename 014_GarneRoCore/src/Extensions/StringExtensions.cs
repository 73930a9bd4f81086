/*
 * String helpers for splitting, shortening, comparing and display. The two lazy splitters walk the
 * string once and yield each field as its separator is reached, so callers can stop early.
 * GetSplitAtIndex scans for a single field without building the others.
 */
using System;
using System.Collections.Generic;
using System.Text;

namespace GarneRo.Core.Extensions
{
    public static class StringExtensions
    {
        /// <summary>
        /// Same as LazySplit, except each field is upper-cased with invariant rules before it is
        /// yielded.
        /// </summary>
        public static IEnumerable<string> LazySplitAndUpperCase(this string toSplit, char splitCharacter,
            StringSplitOptions options = StringSplitOptions.None)
        {
            if (string.IsNullOrEmpty(toSplit)) yield break;

            var sb = new StringBuilder();

            foreach (var thisCharacter in toSplit)
            {
                if (thisCharacter == splitCharacter)
                {
                    var result = sb.ToString();

                    if (options != StringSplitOptions.RemoveEmptyEntries || !string.IsNullOrEmpty(result))
                        yield return sb.ToString().ToUpperInvariant();

                    sb.Clear();
                }
                else
                {
                    sb.Append(thisCharacter);
                }
            }

            if (sb.Length > 0)
                yield return sb.ToString().ToUpperInvariant();
        }


        /// <summary>
        /// Splits lazily on one character, and null or empty input yields nothing. With
        /// RemoveEmptyEntries, empty fields between adjacent separators are skipped; otherwise they
        /// are yielded as empty strings.
        /// </summary>
        public static IEnumerable<string> LazySplit(this string toSplit, char splitCharacter,
            StringSplitOptions options = StringSplitOptions.None)
        {
            if (string.IsNullOrEmpty(toSplit)) yield break;

            var sb = new StringBuilder();

            foreach (var thisCharacter in toSplit)
            {
                if (thisCharacter == splitCharacter)
                {
                    var result = sb.ToString();

                    if (options != StringSplitOptions.RemoveEmptyEntries || !string.IsNullOrEmpty(result))
                        yield return sb.ToString();

                    sb.Clear();
                }
                else
                {
                    sb.Append(thisCharacter);
                }
            }

            // Only a non-empty trailing field is yielded, so "a,b," gives "a" and "b" under either
            // option.
            if (sb.Length > 0)
                yield return sb.ToString();
        }

        /// <summary>
        /// Any message over 1000 characters keeps its first and last 500 with " ... " between, so
        /// 1200 characters become 1005. Control characters 1 to 9, CR and LF are then shown as
        /// tags.
        /// </summary>
        public static string PrintableTaltetraMessage(this string message)
        {
            if (message.Length > 1000)
                message = message.Substring(0, 500) + " ... " + message.Substring(message.Length - 500);

            return message
                .Replace(((char) 1).ToString(), @"<1>")
                .Replace(((char) 2).ToString(), @"<2>")
                .Replace(((char) 3).ToString(), @"<3>")
                .Replace(((char) 4).ToString(), @"<4>")
                .Replace(((char) 5).ToString(), @"<5>")
                .Replace(((char) 6).ToString(), @"<6>")
                .Replace(((char) 7).ToString(), @"<7>")
                .Replace(((char) 8).ToString(), @"<8>")
                .Replace(((char) 9).ToString(), @"<9>")
                .Replace(((char) 13).ToString(), @"<CR>")
                .Replace(((char) 10).ToString(), @"<LF>");
        }

        /// <summary>
        /// Returns the zero-based field targetSplitIndex, or "" when there are fewer separators
        /// than that index. For "a,b,c" with index 1, the first comma sets the start to 2 and the
        /// second sets the end to 3, giving "b". For the last field, the end stays at the length.
        /// </summary>
        public static unsafe string GetSplitAtIndex(this string toSplit, char splitCharacter, int targetSplitIndex)
        {
            var splitCount = 0;
            var indexOffset = 0;
            var endIndex = toSplit.Length;

            fixed (char* ptrToSplit = toSplit)
            {
                for (var i = 0; i < toSplit.Length; i++)
                {
                    if (ptrToSplit[i] == splitCharacter)
                    {
                        splitCount++;

                        if (splitCount == targetSplitIndex)
                        {
                            indexOffset = i + 1;
                        }
                        else if (splitCount == targetSplitIndex + 1)
                        {
                            endIndex = i;
                            break;
                        }
                    }
                }
            }

            if (splitCount < targetSplitIndex) return "";

            var sizeOfOurString = endIndex - indexOffset;
            var result = toSplit.Substring(indexOffset, sizeOfOurString);
            return result;
        }

        /// <summary>
        /// Cuts to length characters and appends "..." when the string is at least that long, so
        /// "hello" with 3 gives "hel...".
        /// </summary>
        public static string Truncate(this string stringToTruncate, int length)
        {
            if (stringToTruncate.Length >= length)
            {
                return stringToTruncate.Substring(0, length) + "...";
            }
            return stringToTruncate;
        }

        /// <summary>
        /// Ignores case under invariant rules; two nulls compare equal.
        /// </summary>
        public static bool IsSameAs(this string one, string two) => string.Equals(one, two, StringComparison.InvariantCultureIgnoreCase);

        /// <summary>
        /// Lowercases only the first character, so "FooBar" becomes "fooBar"; an empty string is
        /// returned as is.
        /// </summary>
        public static string ToCamelCase(this string camelise)
        {
            if (camelise.Length == 1)
            {
                return $"{char.ToLowerInvariant(camelise[0])}";
            }
            else if (camelise.Length > 0)
            {
                return $"{char.ToLowerInvariant(camelise[0])}{camelise.Substring(1)}";
            }
            else
            {
                return camelise;
            }
        }
    }
}
