using System;
using System.Collections.Generic;
using System.Linq;

namespace GarneRo.Core.Extensions
{
    public static class EnumerableExtensions
    {
        public static bool IsNullOrEmpty<T>(this IEnumerable<T> items)
        {
            return items == null || !items.Any();
        }

        public static void ForEach<T>(this IEnumerable<T> items, Action<T> action)
        {
            foreach (var item in items)
            {
                action(item);
            }
        }

        public static IEnumerable<IEnumerable<T>> Chunk<T>(this IEnumerable<T> items, int size)
        {
            var chunk = new List<T>(size);
            foreach (var item in items)
            {
                chunk.Add(item);
                if (chunk.Count == size)
                {
                    yield return chunk;
                    chunk = new List<T>(size);
                }
            }

            if (chunk.Count > 0)
                yield return chunk;
        }

        public static IEnumerable<T> Interlace<T>(this IEnumerable<T> first, IEnumerable<T> second)
        {
            using (var firstItems = first.GetEnumerator())
            using (var secondItems = second.GetEnumerator())
            {
                bool firstHasMore, secondHasMore;
                do
                {
                    firstHasMore = firstItems.MoveNext();
                    if (firstHasMore)
                        yield return firstItems.Current;

                    secondHasMore = secondItems.MoveNext();
                    if (secondHasMore)
                        yield return secondItems.Current;
                } while (firstHasMore || secondHasMore);
            }
        }
    }
}
