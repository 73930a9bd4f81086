/*
 * JSON settings choosing CSV or Clever as the import source and naming the student and teacher CSV
 * files. The file paths default to relative paths under Data\CSVImport.
 */
using System.ComponentModel;
using Newtonsoft.Json;

namespace Server.CleverService
{
    public class SisImportConfiguration
    {
        public const string DefaultStudentsCsv = @"Data\CSVImport\students.csv";
        public const string DefaultTeachersCsv = @"Data\CSVImport\teachers.csv";

        public SisImportConfiguration()
        {
            StudentsFile = DefaultStudentsCsv;
            TeachersFile = DefaultTeachersCsv;
        }

        public bool ShouldImportFromCsv { get; set; }

        /// <summary>
        /// With IgnoreAndPopulate, a property missing from the JSON gets the default path, and a
        /// value equal to the default is left out when serializing.
        /// </summary>
        [DefaultValue(DefaultStudentsCsv), JsonProperty(Required = Required.Default, DefaultValueHandling = DefaultValueHandling.IgnoreAndPopulate)]
        public string StudentsFile { get; set; }

        [DefaultValue(DefaultTeachersCsv), JsonProperty(Required = Required.Default, DefaultValueHandling = DefaultValueHandling.IgnoreAndPopulate)]
        public string TeachersFile { get; set; }
    }
}
