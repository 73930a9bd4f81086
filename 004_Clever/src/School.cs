using System;
using Newtonsoft.Json;

namespace Clever
{
	public class School : IEntity
	{
		/// <summary>
		/// The id of this school.
		/// </summary>
		public string Id { get; set; }

		/// <summary>
		/// The id of the district this school belongs to.
		/// </summary>
		public string District { get; set; }

		/// <summary>
		/// Timestamp when this school was last modified.
		/// </summary>
		[JsonProperty("last_modified")]
		public DateTime LastModified { get; set; }

		/// <summary>
		/// The name of this school.
		/// </summary>
		public string Name { get; set; }

		/// <summary>
		/// The school state ID, often from a data warehouse solution or the state education agency.
		/// </summary>
		[JsonProperty("state_id")]
		public string StateId { get; set; }

		/// <summary>
		/// A SIS provided number representing the school.
		/// </summary>
		[JsonProperty("school_number")]
		public string SchoolNumber { get; set; }

		/// <summary>
		/// Intended to store the Skyward identifier.
		/// </summary>
		[JsonProperty("sis_id")]
		public string SisId { get; set; }

		/// <summary>
		/// The school's NCES ID, issued by the National Center for Education Statistics.
		/// </summary>
		[JsonProperty("nces_id")]
		public string NcesId { get; set; }

		/// <summary>
		/// The lowest grade level that exists at this school.
		/// </summary>
		[JsonProperty("low_grade")]
		public GradeLevel LowGrade { get; set; }

		/// <summary>
		/// The highest grade level that exists at this school.
		/// </summary>
		[JsonProperty("high_grade")]
		public GradeLevel HighGrade { get; set; }

		public SchoolPrincipal Principal { get; set; }

		/// <summary>
		/// The MDR number of this school.
		/// </summary>
		[JsonProperty("mdr_number")]
		public string MdrNumber { get; set; }

		public string Phone { get; set; }
	}
}
