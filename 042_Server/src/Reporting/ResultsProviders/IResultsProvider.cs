/*
 * Produces results for a report.
 */
using DataBrokerClient.DataProvider;

namespace Server.Reporting.ResultsProviders
{
    public interface IResultsProvider
    {
        ReportResults GetResults();
    }
}
