using System;
using System.Collections.Generic;
using System.Linq;
using DataBrokerClient.DataProvider;

namespace Server.Reporting.ResultsProviders {
	public class ConfigurationDataProvider : IResultsProvider {
		private readonly Func<IDictionary<String, String>> _configurationSource;

		public ConfigurationDataProvider(Func<IDictionary<String, String>> configurationSource) {
			_configurationSource = configurationSource;
		}

		public ReportResults GetResults() {
			if (_configurationSource == null) {
				return ReportResults.EmptyResults;
			}

			return new ReportResults(
				"configuration",
				new[] { "key", "value" },
				_configurationSource().Select(entry => new ResultRow(new object[] { entry.Key, entry.Value }))
				);
		}
	}
}
