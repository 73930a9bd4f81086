/*
 * Holds the CSV import settings. The constructor sets the default file paths. IgnoreAndPopulate
 * with DefaultValue makes the JSON deserializer fill in those defaults when a property is absent,
 * and skip writing properties that equal them. ClientConfigSanitiser later makes these default
 * paths absolute.
 */
using System.ComponentModel;
using Newtonsoft.Json;

namespace Clever.ImportConfiguration
{
    public class ImportClientConfiguration
    {
        public const string DefaultStudentsCsv = @"Data\CSVImport\students.csv";
        public const string DefaultTeachersCsv = @"Data\CSVImport\teachers.csv";

        public ImportClientConfiguration()
        {
            StudentsFile = DefaultStudentsCsv;
            TeachersFile = DefaultTeachersCsv;
        }

        public bool ShouldImportFromCsv { get; set; }

        [DefaultValue(@"Data\CSVImport\students.csv")]
        [JsonProperty(
            Required = Required.Default,
            DefaultValueHandling = DefaultValueHandling.IgnoreAndPopulate
        )]
        public string StudentsFile { get; set; }

        [DefaultValue(@"Data\CSVImport\teachers.csv")]
        [JsonProperty(
            Required = Required.Default,
            DefaultValueHandling = DefaultValueHandling.IgnoreAndPopulate
        )]
        public string TeachersFile { get; set; }
    }
}
