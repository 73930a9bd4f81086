/*
 * Builds an ICleverClient from a token, with an optional message handler.
 */
using System.Net.Http;

namespace Clever.ImportClients
{
    public interface IImportClientFactory
    {
        ICleverClient Build(string token, HttpMessageHandler handler = null);
    }
}
