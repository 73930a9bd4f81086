using System.Collections.Generic;
using DataBrokerClient.DataProvider;

namespace Server.Reporting.ResultsProviders
{
    /// <summary>The results provider of each reporting source by its name; a source the server does not hold gives empty results.</summary>
    public class ResultsProviderFactory : IResultsProviderFactory
    {
        private readonly IDictionary<string, IResultsProvider> _providers;

        public ResultsProviderFactory(IDictionary<string, IResultsProvider> providers)
        {
            _providers = providers;
        }

        public IResultsProvider GetResultsProvider(string source)
        {
            return _providers.TryGetValue(source, out var provider) ? provider : new NoResultsProvider();
        }

        private class NoResultsProvider : IResultsProvider
        {
            public ReportResults GetResults()
            {
                return ReportResults.EmptyResults;
            }
        }
    }
}
