/*
 * Reads and writes the SIS import configuration file at a given path, which defaults to
 * SisImportPath.ConfigPath. It answers queries from that file: whether the source is CSV or
 * Clever, where the CSV files are, and whether both exist. Each query rereads the file. A missing
 * or unparsable file acts as the default configuration, meaning Clever import with the default CSV
 * paths. Two message handlers let the source be read and saved by message name.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using Clever.ImportClients;
using log4net;
using Newtonsoft.Json;
using ServerApp.Clever;

namespace Server.CleverService
{
    public class SisImportService : IMessageHandlerProvider, ISisImportService
    {
        private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

        private readonly string _configurationPath;

        public SisImportService()
            : this(SisImportPath.ConfigPath)
        {
        }

        public SisImportService(string configurationPath)
        {
            _configurationPath = configurationPath;
        }

        /// <summary>
        /// Both handlers are wrapped with ExceptionSafeHandler. The read handler ignores its input;
        /// the save handler passes it on as the option name.
        /// </summary>
        public IDictionary<string, Func<string, string>> GetMessageHandlers()
        {
            return new Dictionary<string, Func<string, string>>
            {
                {
                    "SIS_IMPORT_SOURCE_CONFIGURATION", d => d.ExceptionSafeHandler(s => ReadImportSourceConfiguration())
                },
                {
                    "SAVE_SIS_IMPORT_SOURCE_CONFIGURATION",
                    d => d.ExceptionSafeHandler(WriteImportSourceConfiguration)
                }
            };
        }

        public string ReadStudentsCsvPath()
        {
            return CorrectPathIfRequired(ReadImportConfiguration().StudentsFile);
        }

        public string ReadTeachersCsvPath()
        {
            return CorrectPathIfRequired(ReadImportConfiguration().TeachersFile);
        }

        public string ReadImportSourceConfiguration()
        {
            return ReadImportSourceOption().ToString();
        }

        /// <summary>
        /// ShouldImportFromCsv is false in the default configuration, so a missing file selects
        /// Clever.
        /// </summary>
        public SisImportOption ReadImportSourceOption()
        {
            if (!ReadImportConfiguration().ShouldImportFromCsv)
            {
                return SisImportOption.Clever;
            }
            return SisImportOption.Csv;
        }

        /// <summary>
        /// Both files must exist. Default relative paths are resolved against the application
        /// location first.
        /// </summary>
        public bool DoCsvFilesExist()
        {
            var configuration = ReadImportConfiguration();
            return File.Exists(CorrectPathIfRequired(configuration.StudentsFile))
                   && File.Exists(CorrectPathIfRequired(configuration.TeachersFile));
        }

        private SisImportConfiguration ReadImportConfiguration()
        {
            if (!File.Exists(_configurationPath))
            {
                Log.InfoFormat("Read import source configuration: None available. Return default");
                return new SisImportConfiguration();
            }
            return ReadConfiguration(File.ReadAllText(_configurationPath));
        }

        /// <summary>
        /// Reads the current settings first so the CSV paths are kept, then changes only the source
        /// flag. It always returns "OK".
        /// </summary>
        private string WriteImportSourceConfiguration(string args)
        {
            var configuration = ReadImportConfiguration();
            Log.InfoFormat("Write import source configuration: {0}", args);

            // Only an exact, case-sensitive "Csv" selects CSV; any other text switches to Clever.
            configuration.ShouldImportFromCsv = args == SisImportOption.Csv.ToString();
            
            var serializeObject = JsonConvert.SerializeObject(configuration, Formatting.Indented);
            File.WriteAllText(_configurationPath, serializeObject);
            return "OK";
        }

        private static SisImportConfiguration ReadConfiguration(string text)
        {
            try
            {
                // A null result or any exception falls back to the default settings.
                return JsonDeserialise.ToObject<SisImportConfiguration>(text) ?? new SisImportConfiguration();
            }
            catch (Exception)
            {
                return new SisImportConfiguration();
            }
        }

        /// <summary>
        /// Only paths starting with Data\CSVImport get the application location prepended. Other
        /// paths, including absolute ones, and null are returned unchanged; for example, "C:\x.csv"
        /// stays as it is.
        /// </summary>
        private static string CorrectPathIfRequired(string path)
        {
            if (path != null && path.StartsWith("Data\\CSVImport"))
            {
                return path.PrependApplicationLocationToPath();
            }
            return path;
        }
    }
}
