/*
 * Reports the configured SIS import source, as text or as an option, and whether CSV files exist.
 */
using ServerApp.Clever;

namespace Server.CleverService
{
    public interface ISisImportService
    {
        string ReadImportSourceConfiguration();
        SisImportOption ReadImportSourceOption();
        bool DoCsvFilesExist();
    }
}
