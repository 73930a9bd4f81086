/*
 * Builds query strings by appending attribute=value pairs, with "?" before the first pair and "&"
 * before later ones.
 */
using System.Collections.Generic;
using System.Linq;

namespace DataBrokerClient.Client
{
	public static class StringExtensions
	{
		/// <summary>
		/// Skips the attribute when the value is null or its ToString is empty.
		/// </summary>
		public static string AppendAttributeIfNotEmpty(this string source, string attribute, object value)
		{
			return !string.IsNullOrEmpty(value?.ToString()) ? source.AppendAttribute(attribute, value) : source;
		}

		public static string AppendAttribute(this string source, string attribute, object value)
		{
			return $"{source}{source.GetCombination()}{attribute}={value}";
		}

		public static string AppendAttributes(this string source, IDictionary<string, object> attributes)
		{
			return attributes == null
				? source
				: attributes.Aggregate(source, (current, a) => current.AppendAttribute(a.Key, a.Value));
		}

		/// <summary>
		/// Example: "api" has no "?", so AppendAttribute("id", 5) gives "api?id=5"; a second call
		/// then adds "&amp;name=x".
		/// </summary>
		public static string GetCombination(this string source)
		{
			return !source.Contains("?") ? "?" : "&";
		}

	}
}
