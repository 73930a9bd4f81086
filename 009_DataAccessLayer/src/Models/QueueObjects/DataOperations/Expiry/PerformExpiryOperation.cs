/*
 * Queue object that deletes rows older than a retention span from each listed table, building one
 * DELETE statement per table.
 */
namespace DataAccessLayer.Models.QueueObjects.DataOperations.Expiry
{
	using System;
	using System.Collections.Generic;
	using System.Linq;

	public class PerformExpiryOperation : IQueueObject
	{
		public TimeSpan RetentionSpan;

		public List<string> Tables { get; set; }

		public Action<ExpiryResult> ExpiryCompleteCallback { get; set; }

		public ObjectTypes ObjectType { get; } = ObjectTypes.PerformExpiry;

		public string GetSql()
		{
			// Fails when there are no tables or when the span is zero or negative; a null Tables
			// list throws from Any.
			if (!Tables.Any() || RetentionSpan <= TimeSpan.Zero)
			{
				throw new ArgumentException();
			}

			var expiryBoundary = DateTime.UtcNow - RetentionSpan;
			// The cutoff is cut down to the date alone, so a row is removed only if its
			// DateOfRecord falls before the start of the boundary's UTC day.
			var expiryString = expiryBoundary.ToString("yyyy-MM-dd");

			var partSelect = Tables.Select(t => "DELETE FROM " + t + " WHERE DateOfRecord < '" + expiryString + "';");
			return string.Join("\n", partSelect);
		}
	}
}
