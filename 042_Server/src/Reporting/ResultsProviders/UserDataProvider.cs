using System.Linq;
using DataBrokerClient.DataProvider;
using ServerApp.Reporting;

namespace Server.Reporting.ResultsProviders {
	public class UserDataProvider : IResultsProvider {
		private readonly UserDataSource _source;

		public UserDataProvider(UserDataSource source) {
			_source = source;
		}

		public ReportResults GetResults() {
			if (_source == null) {
				return ReportResults.EmptyResults;
			}

			return new ReportResults(
				"users",
				new[] { "username", "role", "enabled" },
				_source.RetrieveUsers().Select(
					user => new ResultRow(
						new object[] {
							user.Username,
							user.Role,
							user.IsEnabled ? 1 : 0
						}
						)
					)
				);
		}
	}
}
