/*
 * Chooses the client for a token: the CSV client for CsvImport.CsvToken, otherwise the HTTP client
 * with the token and handler. Every Build loads the configuration from a JSON file under the
 * application base directory and sanitises it, even when it returns the HTTP client, which never
 * uses it.
 */
using System.IO;
using System.Net.Http;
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

        public ICleverClient Build(string token, HttpMessageHandler handler = null)
        {
            var config = GetConfig();
            if (token == CsvImport.CsvToken)
                return new CsvImportClient(config);
            return new CleverImportClient(token, handler);
        }

        private ImportClientConfiguration GetConfig()
        {
            var config = ClientConfigProvider.GetConfig(ConfigFile.PrependApplicationLocationToPath());
            return _sanitiser.SanitiseConfig(config);
        }
    }
}
