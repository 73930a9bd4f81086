using System.IO;
using Clever.ImportConfiguration;

namespace Clever.ImportClients
{
    public class ImportClientFactory : IImportClientFactory
    {
        private readonly IClientConfigSanitiser _sanitiser;
        public static string ConfigFile { get; } = Path.Combine("Data", "importconfiguration.json");

        public ImportClientFactory(IClientConfigSanitiser sanitiser)
        {
            _sanitiser = sanitiser;
        }

        public ICleverClient Build(string token)
        {
            var config = GetConfig();
            if (token == CsvImport.CsvToken)
                return new CsvImportClient(config);
            return new CleverImportClient(token);
        }

        private ImportClientConfiguration GetConfig()
        {
            var config = ClientConfigProvider.GetConfig(ConfigFile.PrependApplicationLocationToPath());
            return _sanitiser.SanitiseConfig(config);
        }
    }
}
