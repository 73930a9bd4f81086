/*
 * Adds an IsNullOrWhiteSpace extension that treats null, empty and all-space strings alike.
 */
using System;

namespace SecurityCenterReader.Extensions
{
	public static class StringExtensions
	{
		public static bool IsNullOrWhiteSpace(this string target) 
		{
			return String.IsNullOrEmpty(target) || target.Trim().Length == 0;
		}
	}
}
