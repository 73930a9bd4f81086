/*
 * Exposes the import client's config file name, and the same name with the application location
 * prepended.
 */
using Clever.ImportClients;

namespace Server.CleverService
{
    public class SisImportPath
    {
        public static string ConfigFile => ImportClientFactory.ConfigFile;

        public static string ConfigPath => ConfigFile.PrependApplicationLocationToPath();
    }
}
