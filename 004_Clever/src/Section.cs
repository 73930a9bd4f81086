using System;
using System.Collections.Generic;
using Newtonsoft.Json;

namespace Clever
{
	public class Section : IEntity
	{
		/// <summary>
		/// The id of this section.
		/// </summary>
		public string Id { get; set; }

		/// <summary>
		/// The id of the district this section belongs to.
		/// </summary>
		public string District { get; set; }

		/// <summary>
		/// The id of the school this section belongs to.
		/// </summary>
		public string School { get; set; }

		/// <summary>
		/// The id of the teacher this section is assigned to.
		/// </summary>
		public string Teacher { get; set; }

		/// <summary>
		/// List of teacher ids this section is assigned to.
		/// </summary>
		public List<string> Teachers { get; set; }

		/// <summary>
		/// Timestamp when this section was last modified (This should always be UTC).
		/// </summary>
		[JsonProperty("last_modified")]
		public DateTime LastModified { get; set; }

		/// <summary>
		/// The name of this section.
		/// </summary>
		public string Name { get; set; }

		/// <summary>
		/// The course name of this section.
		/// </summary>
		[JsonProperty("course_name")]
		public string CourseName { get; set; }

		/// <summary>
		/// The course description of this section.
		/// </summary>
		[JsonProperty("course_description")]
		public string CourseDescription { get; set; }

		/// <summary>
		/// The course number of this section.
		/// </summary>
		[JsonProperty("course_number")]
		public string CourseNumber { get; set; }

		/// <summary>
		/// The period to which this section belongs (see the terminology section of the API reference for more information on periods).
		/// </summary>
		public string Period { get; set; }

		/// <summary>
		/// The subject of this section.
		/// </summary>
		public string Subject { get; set; }

		/// <summary>
		/// List of student ids that are apart of this section.
		/// </summary>
		public List<string> Students { get; set; }

		/// <summary>
		/// Intended to store the MAPS id.
		/// </summary>
		[JsonProperty("sis_id")]
		public string SisId { get; set; }

		/// <summary>
		/// Section number from student information system (if different than sis_id).
		/// </summary>
		[JsonProperty("section_number")]
		public string SectionNumber { get; set; }

		/// <summary>
		/// The grade level of this section.
		/// </summary>
		public GradeLevel Grade { get; set; }

		/// <summary>
		/// Term associated with the section.
		/// </summary>
		public SectionTerm Term { get; set; }
	}
}
