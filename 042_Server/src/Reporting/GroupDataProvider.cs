using System;
using System.Collections.Generic;
using System.Linq;
using Data.Models;
using DataBrokerClient.DataProvider;
using Server.Reporting.ResultsProviders;

namespace Server.Reporting {
	public class GroupDataProvider : IResultsProvider {
		private readonly Func<IEnumerable<Group>> _source;

		public GroupDataProvider(Func<IEnumerable<Group>> source) {
			_source = source;
		}

		public ReportResults GetResults() {
			if (_source == null) {
				return ReportResults.EmptyResults;
			}

			return new ReportResults(
				"groups",
				new[] { "id", "name", "type" },
				_source().Select(group => new ResultRow(new object[] { group.Id, group.Name, (int)group.Type }))
				);
		}
	}
}
