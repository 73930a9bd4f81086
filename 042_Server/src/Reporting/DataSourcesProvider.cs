using System.Collections.Generic;
using System.Linq;
using DataBrokerClient.DataProvider;
using Server.Reporting.ResultsProviders;

namespace Server.Reporting
{
	public class DataSourcesProvider : IResultsProvider
	{
		private readonly IEnumerable<string> _sources;

		public DataSourcesProvider(IEnumerable<string> sources)
		{
			_sources = sources;
		}

		public ReportResults GetResults()
		{
			return new ReportResults(
				"sources",
				new[]
				{
					"sources"
				},
				_sources.Select(s => new ResultRow(new object[] { s })).ToArray()
			);
		}
	}
}
