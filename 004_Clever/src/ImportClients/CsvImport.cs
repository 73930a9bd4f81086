/*
 * Holds the token that makes ImportClientFactory build the CSV client.
 */
namespace Clever.ImportClients
{
    public class CsvImport
    {
        public const string CsvToken = "CsvToken";
    }
}
