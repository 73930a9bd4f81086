/*
 * Takes an import client configuration and returns its sanitised form.
 */
using Clever.ImportConfiguration;

namespace Clever.ImportClients
{
    public interface IClientConfigSanitiser
    {
        ImportClientConfiguration SanitiseConfig(ImportClientConfiguration config);
    }
}
