/*
 * Loads and saves CleverConfiguration as JSON through an injected encrypted-file function, and
 * passes import-source queries straight to the SIS import service. The function takes a filename,
 * content and a read/write mode, and returns the file text.
 */
using System;
using ApplicationDataDLL;
using Definitions;
using Newtonsoft.Json;
using ServerApp.Clever;

namespace Server.CleverService
{
    public class CleverConfigurationPersister : ISisConfigurationPersister
    {
        private readonly string _encryptedFilename;
        private readonly ISisImportService _sisImportService;
        private readonly Func<string, string, ReadOrWrite, string> _encryptedFileProvider;
        private const string IgnoredWhenReadingData = "";

        public CleverConfigurationPersister(
            Func<string, string, ReadOrWrite, string> encryptedFileProvider,
            string encryptedFilename, 
            ISisImportService sisImportService)
        {
            _encryptedFilename = encryptedFilename;
            _sisImportService = sisImportService;
            _encryptedFileProvider = encryptedFileProvider;
        }

        public SisImportOption ReadImportSource()
        {
            return _sisImportService.ReadImportSourceOption();
        }
        
        public bool DoCsvImportFilesExist()
        {
            return _sisImportService.DoCsvFilesExist();
        }
        
        public CleverConfiguration RetrieveConfiguration()
        {
            // On a read the content argument is an empty string; only the returned text matters.
            var jsonText = _encryptedFileProvider(_encryptedFilename, IgnoredWhenReadingData, ReadOrWrite.Read);
            // A null or empty result yields a new default configuration instead of being
            // deserialized.
            if (!string.IsNullOrEmpty(jsonText))
            {
                return JsonConvert.DeserializeObject<CleverConfiguration>(jsonText);
            }
            return new CleverConfiguration();
        }
        
        public void WriteConfiguration(CleverConfiguration config)
        {
            // The file function's return value is discarded on write.
            _encryptedFileProvider(_encryptedFilename, JsonConvert.SerializeObject(config), ReadOrWrite.Write);
        }
    }
}
