/*
 * Picks the results provider for a named reporting source.
 */
namespace Server.Reporting.ResultsProviders
{
    public interface IResultsProviderFactory
    {
        IResultsProvider GetResultsProvider(string source);
    }
}
