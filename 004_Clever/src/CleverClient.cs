/*
 * Gives callers one ICleverClient whose data comes either from the remote API over HTTP or from
 * local CSV files, chosen once at construction. The constructor passes the token and optional
 * handler to ImportClientFactory. The factory loads and sanitises the import configuration and
 * returns the inner client. Every query method then awaits the same call on that inner client, so
 * results, exceptions and any NotSupportedException pass straight through. Dispose releases the
 * inner client.
 */
using System.Collections.Generic;
using System.Net.Http;
using System.Threading.Tasks;
using Clever.ImportClients;

namespace Clever
{
    public class CleverClient : ICleverClient
    {
        private readonly ICleverClient _client;

        /// <summary>
        /// Passing CsvImport.CsvToken as the token selects the CSV client, and any other string is
        /// sent as a bearer token. The configuration file is read on every construction, whichever
        /// client is built.
        /// </summary>
        public CleverClient(string token, HttpMessageHandler handler = null)
        {
            var factory = new ImportClientFactory(new ClientConfigSanitiser());
            _client = factory.Build(token, handler);
        }
        
        public async Task<IEnumerable<District>> GetDistricts()
        {
            return await _client.GetDistricts();
        }

        public async Task<IEnumerable<Teacher>> GetTeachers()
        {
            return await _client.GetTeachers();
        }

        public async Task<IEnumerable<Student>> GetStudents()
        {
            return await _client.GetStudents();
        }

        public async Task<IEnumerable<Section>> GetSections()
        {
            return await _client.GetSections();
        }

        public async Task<IEnumerable<School>> GetSchools()
        {
            return await _client.GetSchools();
        }

        public async Task<IEnumerable<Event>> GetEvents()
        {
            return await _client.GetEvents();
        }

        public async Task<IEnumerable<SchoolAdmin>> GetSchoolAdmins()
        {
            return await _client.GetSchoolAdmins();
        }

        public async Task<Teacher> GetTeacher(string teacher)
        {
            return await _client.GetTeacher(teacher);
        }

        public async Task<IEnumerable<Section>> GetSectionsForSchool(string school)
        {
            return await _client.GetSectionsForSchool(school);
        }

        public async Task<IEnumerable<Student>> GetStudentsForSchool(string school)
        {
            return await _client.GetStudentsForSchool(school);
        }

        public async Task<IEnumerable<Teacher>> GetTeachersForSchool(string school)
        {
            return await _client.GetTeachersForSchool(school);
        }

        public async Task<IEnumerable<SchoolAdmin>> GetSchoolAdminsForSchool(string school)
        {
            return await _client.GetSchoolAdminsForSchool(school);
        }

        public void Dispose()
        {
            _client.Dispose();
        }
    }
}
