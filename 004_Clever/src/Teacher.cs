using System;
using System.Collections.Generic;
using Newtonsoft.Json;

namespace Clever
{
	public class Teacher : IEntity
	{
		/// <summary>
		/// The id of this teacher.
		/// </summary>
		public string Id { get; set; }

		/// <summary>
		/// The id of the school this teacher belongs to.
		/// </summary>
		public string School { get; set; }

		/// <summary>
		/// List of school ids this teacher belongs to.
		/// </summary>
		public List<string> Schools { get; set; }

		/// <summary>
		/// The id of the district this teacher belongs to.
		/// </summary>
		public string District { get; set; }

		/// <summary>
		/// Timestamp when this teacher was last modified (This should always be UTC).
		/// </summary>
		[JsonProperty("last_modified")]
		public DateTime LastModified { get; set; }

		/// <summary>
		/// Intended to store the MAPS ID.
		/// </summary>
		[JsonProperty("sis_id")]
		public string SisId { get; set; }

		/// <summary>
		/// The teacher's email.
		/// </summary>
		public string Email { get; set; }

		/// <summary>
		/// This teacher's name.
		/// </summary>
		public FullName Name { get; set; }

		/// <summary>
		/// Teacher number from student information system.
		/// </summary>
		[JsonProperty("teacher_number")]
		public string TeacherNumber { get; set; }

		/// <summary>
		/// The school state ID, often from a data warehouse solution or the state education agency.
		/// </summary>
		[JsonProperty("state_id")]
		public string StateId { get; set; }

		/// <summary>
		/// This teacher's title.
		/// </summary>
		public string Title { get; set; }

		public UserCredentials Credentials { get; set; }
	}
}
