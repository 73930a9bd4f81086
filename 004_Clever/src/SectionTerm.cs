/*
 * Holds a term's name and dates; the nullable dates stay null when the JSON omits them or sets
 * them to null.
 */
using System;
using Newtonsoft.Json;

namespace Clever
{
	public class SectionTerm
	{
		public string Name { get; set; }
		[JsonProperty("start_date")]
		public DateTime? StartDate { get; set; }
		[JsonProperty("end_date")]
		public DateTime? EndDate { get; set; }
	}
}
