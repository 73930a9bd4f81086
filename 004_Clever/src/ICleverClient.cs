/*
 * Defines asynchronous read operations for districts, schools, teachers, students, sections,
 * school admins and events, each returning a task.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace Clever
{
    /// <summary>
    /// This interface extends IDisposable, so callers should dispose a client once its calls are
    /// finished.
    /// </summary>
    public interface ICleverClient : IDisposable
    {
        Task<IEnumerable<District>> GetDistricts();

        Task<IEnumerable<Teacher>> GetTeachers();

        Task<IEnumerable<Student>> GetStudents();

        Task<IEnumerable<Section>> GetSections();

        Task<IEnumerable<School>> GetSchools();

        Task<IEnumerable<Event>> GetEvents();

        Task<IEnumerable<SchoolAdmin>> GetSchoolAdmins();

        Task<Teacher> GetTeacher(string teacher);

        /// <summary>
        /// The ForSchool methods take the school as a string, and GetTeacher returns a single
        /// record.
        /// </summary>
        Task<IEnumerable<Section>> GetSectionsForSchool(string school);

        Task<IEnumerable<Student>> GetStudentsForSchool(string school);

        Task<IEnumerable<Teacher>> GetTeachersForSchool(string school);

        Task<IEnumerable<SchoolAdmin>> GetSchoolAdminsForSchool(string school);
    }
}
