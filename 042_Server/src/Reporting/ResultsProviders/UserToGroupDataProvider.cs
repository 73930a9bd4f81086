using System.Linq;
using DataBrokerClient.DataProvider;
using ServerApp.Reporting;

namespace Server.Reporting.ResultsProviders {
	public class UserToGroupDataProvider : IResultsProvider {
		private readonly UserToGroupDataSource _source;

		public UserToGroupDataProvider(UserToGroupDataSource source) {
			_source = source;
		}

		public ReportResults GetResults() {
			if (_source == null) {
				return ReportResults.EmptyResults;
			}

			return new ReportResults(
				"users_to_groups",
				new[] { "id", "username", "groupid" },
				_source.RetrieveUserToGroups().Select(
					mapping => new ResultRow(
						new object[] {
							mapping.Id,
							mapping.Username,
							mapping.GroupId
						}
						)
					)
				);
		}
	}
}
