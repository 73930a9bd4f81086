/*
 * Rewrites the teacher and student file paths in place and returns the same object. Paths starting
 * with the Data\CSVImport prefix become absolute under the application base directory; other paths
 * and null pass through unchanged.
 */
using Clever.ImportConfiguration;

namespace Clever.ImportClients
{
    public class ClientConfigSanitiser : IClientConfigSanitiser
    {
        public ImportClientConfiguration SanitiseConfig(ImportClientConfiguration config)
        {
            config.TeachersFile = CorrectPathIfRequired(config.TeachersFile);
            config.StudentsFile = CorrectPathIfRequired(config.StudentsFile);

            return config;
        }

        private static string CorrectPathIfRequired(string path)
        {
            if (path == null) return null;
            if (!path.StartsWith(@"Data\CSVImport")) return path;
            
            return path.PrependApplicationLocationToPath();
        }
    }
}
