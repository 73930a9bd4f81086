/*
 * Reads and writes the stored Clever configuration, reports the import source, and reports whether
 * CSV import files exist.
 */
using ServerApp.Clever;

namespace Server.CleverService
{
    public interface ISisConfigurationPersister
    {
        SisImportOption ReadImportSource();
        bool DoCsvImportFilesExist();
        CleverConfiguration RetrieveConfiguration();
        void WriteConfiguration(CleverConfiguration config);
    }
}
