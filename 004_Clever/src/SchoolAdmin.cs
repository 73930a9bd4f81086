using System.Collections.Generic;
using Newtonsoft.Json;

namespace Clever
{
	public class SchoolAdmin : IEntity
	{
		/// <summary>
		/// The id of this school admin.
		/// </summary>
		public string Id { get; set; }

		/// <summary>
		/// The district id of this school admin.
		/// </summary>
		public string District { get; set; }

		/// <summary>
		/// The full name of this school admin.
		/// </summary>
		public FullName Name { get; set; }

		/// <summary>
		/// The title of this school admin.
		/// </summary>
		public string Title { get; set; }

		/// <summary>
		/// The email of this school admin.
		/// </summary>
		public string Email { get; set; }

		/// <summary>
		/// List of school ids this school admin administers.
		/// </summary>
		public List<string> Schools { get; set; }

		/// <summary>
		/// Intended to store the staff id.
		/// </summary>
		[JsonProperty("staff_id")]
		public string StaffId { get; set; }

		public UserCredentials Credentials { get; set; }
	}
}
