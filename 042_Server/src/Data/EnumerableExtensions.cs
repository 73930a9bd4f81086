using System;
using System.Collections.Generic;
using System.Linq;

namespace Server.Data
{
    public static class EnumerableExtensions
    {
        /// <summary>
        /// Provide a way to chain an operation to execute only if anything is in the enumerable
        /// </summary>
        public static IEnumerable<T> IfAnyDo<T>(this IEnumerable<T> input, Action<IEnumerable<T>> action)
        {
            var innerList = input.ToList();

            if (innerList.Any())
            {
                action(innerList);
            }

            return innerList;
        }
    }
}
