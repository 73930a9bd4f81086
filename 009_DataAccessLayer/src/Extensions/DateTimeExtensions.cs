/*
 * Converts between DateTime and milliseconds since the Unix epoch.
 */
namespace DataAccessLayer.Extensions
{
	using System;

	public static class DateTimeExtensions
	{
		public static Int64 ToMillisecondsFromEpoch(this DateTime datetime)
		{
			// DateTime subtraction ignores Kind, so a local value is measured as though it were
			// UTC.
			return Convert.ToInt64((datetime - GetEpochDate()).TotalMilliseconds);
		}

		public static DateTime FromMillisecondsFromEpoch(Int64 msSinceEpoch)
		{
			// The result always has Kind Utc.
			return GetEpochDate().AddMilliseconds(msSinceEpoch);
		}

		private static DateTime GetEpochDate()
		{
			return new DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc);
		}
	}
}
