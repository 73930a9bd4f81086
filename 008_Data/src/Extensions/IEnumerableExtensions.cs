/*
 * Returns text when the sequence has items by IsNullOrEmpty, otherwise an empty string.
 */
using System.Collections.Generic;
using GarneRo.Core.Extensions;

namespace Data.Extensions
{
    public static class IEnumerableExtensions
    {
        public static string AddOnlyIfNotNullOrEmpty<T>(this IEnumerable<T> me, string text)
        {
            return me.IsNullOrEmpty() ? "" : text;
        }
    }
}
