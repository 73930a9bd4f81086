/*
 * Loads the import configuration from a JSON file. It swallows every exception, so a missing,
 * unreadable or invalid file, or one that deserializes to null, yields a freshly built default
 * configuration.
 */
using System;
using System.IO;
using Clever.ImportConfiguration;
using Newtonsoft.Json;

namespace Clever.ImportClients
{
    public static class ClientConfigProvider
    {
        public static ImportClientConfiguration GetConfig(string filename)
        {
            try
            {
                return JsonConvert.DeserializeObject<ImportClientConfiguration>(File.ReadAllText(filename)) ??
                       new ImportClientConfiguration();
            }
            catch (Exception)
            {
                // we can probably live with a default config
            }

            return new ImportClientConfiguration();
        }
    }
}
