/*
 * Collection helpers: a count that treats a null collection as empty, and a lookup of the declared
 * element type.
 */
namespace DataAccessLayer.Extensions
{
	using System.Collections;
	using System.Collections.Generic;

	public static class CollectionExtensions
	{
		public static int CountOrDefault<T>(this IEnumerable<T> collection)
		{
			if (collection == null)
			{
				return 0;
			}

			return System.Linq.Enumerable.Count(collection);
		}

		/// <summary>
		/// Returns the compile-time T and never the runtime types of the items, which also makes it
		/// work on a null or empty sequence.
		/// </summary>
		public static System.Type GetItemType<T>(this IEnumerable<T> enumerable)
		{
			return typeof(T);
		}
	}
}
