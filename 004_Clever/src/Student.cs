using System;
using Newtonsoft.Json;

namespace Clever
{
	public class Student : IEntity
	{
		/// <summary>
		/// The id of this student.
		/// </summary>
		public string Id { get; set; }

		/// <summary>
		/// The id of the district this student belongs to.
		/// </summary>
		public string District { get; set; }

		/// <summary>
		/// The id of the school this student belongs to.
		/// </summary>
		public string School { get; set; }

		/// <summary>
		/// Timestamp when this student was last modified (This should always be UTC).
		/// </summary>
		[JsonProperty("last_modified")]
		public DateTime LastModified { get; set; }

		/// <summary>
		/// Student number from student information system.
		/// </summary>
		[JsonProperty("student_number")]
		public string StudentNumber { get; set; }

		/// <summary>
		/// The school state ID, often from a data warehouse solution or the state education agency.
		/// </summary>
		[JsonProperty("state_id")]
		public string StateId { get; set; }

		/// <summary>
		/// Intended to store the MAPS ID.
		/// </summary>
		[JsonProperty("sis_id")]
		public string SisId { get; set; }

		/// <summary>
		/// The student's name.
		/// </summary>
		public FullName Name { get; set; }
		public StudentLocation Location { get; set; }

		public StudentGender Gender { get; set; }

		[JsonProperty(NullValueHandling = NullValueHandling.Ignore)]
		public DateTime Dob { get; set; }

		public GradeLevel Grade { get; set; }

		/// <summary>
		/// English language learner status.
		/// </summary>
		[JsonProperty("ell_status")]
		public EnglishLanguageLearner EnglishLanguageLearnerStatus { get; set; }

		public StudentRace Race { get; set; }

		[JsonProperty("hispanic_ethnicity")]
		public StudentHispanicEthnicity HispanicEthnicity { get; set; }

		/// <summary>
		/// (Included only if Email Permission is Enabled. Please refer to Clever's Data Privacy Policy)
		/// </summary>
		public string Email { get; set; }

		public UserCredentials Credentials { get; set; }
	}
}
