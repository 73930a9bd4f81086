/*
 * Serves roster data from a students CSV file and a teachers CSV file, whose paths come from
 * ImportClientConfiguration, under one fixed district and one school. Each row parses into a
 * username and a class name. Sections come from grouping student rows by class, students and
 * teachers from grouping rows by username. Every id is an object id hashed from a username or
 * class name. Files are reread on each call, the school argument is ignored, and queries with no
 * CSV equivalent throw NotSupportedException.
 */
using System;
using Clever.ObjectID;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using Clever.ImportConfiguration;

namespace Clever.ImportClients
{
    public class CsvImportClient : ICleverClient
    {
        private class CsvEntry
        {
            public string Username;
            public string ClassName;
        }

        private readonly ImportClientConfiguration _importClientConfiguration;
        /// <summary>
        /// This id is shared by the single district and set as District on every school, section,
        /// student and teacher produced here.
        /// </summary>
        private const string DistrictId = "58d291f5de01430001c8d192";
        private const string SchoolId = "CSV";

        public CsvImportClient(ImportClientConfiguration importClientConfiguration)
        {
            _importClientConfiguration = importClientConfiguration;
        }

        public void Dispose()
        {
        }

        public Task<IEnumerable<District>> GetDistricts()
        {
            return Task.FromResult(new List<string> { DistrictId }.Select(districtId => new District
            {
                Id = districtId,
                Name = "CSV import district"
            }));
        }

        public Task<IEnumerable<School>> GetSchools()
        {
            var schools = new List<string> {SchoolId};
            return
                Task.FromResult(schools.Select(schoolId =>
                    new School
                    {
                        Id = schoolId,
                        District = DistrictId,
                        Name = $"{schoolId} import school"
                    }));
        }

        public Task<Teacher> GetTeacher(string teacher)
        {
            throw new NotSupportedException();
        }

        /// <summary>
        /// Every call rereads both files. A missing students file throws, but a missing teachers
        /// file just leaves the sections without teachers.
        /// </summary>
        public Task<IEnumerable<Section>> GetSectionsForSchool(string school)
        {
            var csvEntries = ParseCsv(_importClientConfiguration.StudentsFile).GroupBy(g => g.ClassName);

            var teacherContents = TeachersFromCsv();
            var teachersInSections = teacherContents.GroupBy(t => t.ClassName).ToList();

            // Example: teacher rows "bob,Math" and "carol,Math" give section Math a Teacher of
            // bob's id and a Teachers list holding only carol's id. A class with no teacher rows
            // gets a null Teacher and an empty Teachers list.
            return Task.FromResult(csvEntries.Select(g => new Section
            {
                Id = GenerateId(g.Key),
                District = DistrictId,
                School = SchoolId,
                Name = g.Key,
                Students = g.Select(l => GenerateId(l.Username)).ToList(),
                Teacher = GetTeachers(teachersInSections, g.Key).FirstOrDefault(),
                Teachers = GetTeachers(teachersInSections, g.Key).Skip(1).ToList()
            }));
        }

        /// <summary>
        /// File.ReadAllLines runs eagerly inside ParseCsv, so a missing file is caught here; other
        /// read failures still propagate.
        /// </summary>
        private IEnumerable<CsvEntry> TeachersFromCsv()
        {
            try
            {
                return (ParseCsv(_importClientConfiguration.TeachersFile));
            }
            catch (FileNotFoundException)
            {
                return new List<CsvEntry>();
            }
        }

        /// <summary>
        /// Despite the parameter name, the value matched is a class name. It returns the object ids
        /// of that class's teacher usernames in file order.
        /// </summary>
        private static IEnumerable<string> GetTeachers(IEnumerable<IGrouping<string, CsvEntry>> teachersInSections,
            string teacherName)
        {
            return teachersInSections.Where(t => t.Key == teacherName).SelectMany(x => x.Select(y => GenerateId(y.Username)));
        }

        public Task<IEnumerable<Student>> GetStudentsForSchool(string school)
        {
            // Grouping by username merges a student listed for several classes into one Student,
            // so rows "alice,Math" and "alice,Art" give a single record.
            return
                Task.FromResult(ParseCsv(_importClientConfiguration.StudentsFile).GroupBy(g => g.Username)
                    .Select(g => new Student
                    {
                        Id = GenerateId(g.Key),
                        District = DistrictId,
                        School = SchoolId,
                        Email = g.Key,
                        Credentials = new UserCredentials {DistrictUsername = g.Key},
                        Name = new FullName {First = g.Key, Last = "from CSV"}
                    }));
        }

        public Task<IEnumerable<Teacher>> GetTeachersForSchool(string school)
        {
            return
                Task.FromResult(
                    TeachersFromCsv().GroupBy(g => g.Username).Select(g => new Teacher
                    {
                        Id = GenerateId(g.Key),
                        District = DistrictId,
                        School = SchoolId,
                        Email = g.Key,
                        Credentials = new UserCredentials {DistrictUsername = g.Key},
                        Name = new FullName {First = g.Key, Last = "from CSV"}
                    }));
        }

        private static string GenerateId(string item)
        {
            return item.GenerateObjectId();
        }

        /// <summary>
        /// The file is read at call time and its first two lines are skipped. Parsing and filtering
        /// of the remaining lines are deferred until enumeration.
        /// </summary>
        private static IEnumerable<CsvEntry> ParseCsv(string inputFile)
        {
            var lines = File.ReadAllLines(inputFile);
            return lines.Skip(2).Select(ToCsvParts).Where(IsValidEntry);
        }

        private static bool IsValidEntry(CsvEntry entry)
        {
            return !String.IsNullOrEmpty(entry.Username) && !String.IsNullOrEmpty(entry.ClassName);
        }

        /// <summary>
        /// Splits on every comma with no quoting or trimming, and extra columns are ignored. A line
        /// without a comma gives a null class name, and IsValidEntry then drops both that entry and
        /// any blank line.
        /// </summary>
        private static CsvEntry ToCsvParts(string input)
        {
            var parts = input.Split(new[] {','});

            return !IsBlankCsvEntry(parts)
                ? new CsvEntry {Username = parts[0], ClassName = parts.Length > 1 ? parts[1] : null}
                : new CsvEntry();
        }

        private static bool IsBlankCsvEntry(string[] parts)
        {
            return parts.Length == 1 && string.IsNullOrEmpty(parts[0]);
        }

        public Task<IEnumerable<Teacher>> GetTeachers()
        {
            throw new NotSupportedException();
        }

        public Task<IEnumerable<Student>> GetStudents()
        {
            throw new NotSupportedException();
        }

        public Task<IEnumerable<Section>> GetSections()
        {
            throw new NotSupportedException();
        }

        public Task<IEnumerable<Event>> GetEvents()
        {
            throw new NotSupportedException();
        }

        public Task<IEnumerable<SchoolAdmin>> GetSchoolAdmins()
        {
            throw new NotSupportedException();
        }

        public Task<IEnumerable<SchoolAdmin>> GetSchoolAdminsForSchool(string school)
        {
            throw new NotSupportedException();
        }
    }
}
