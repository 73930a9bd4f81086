using System;
using System.Collections.Generic;
using System.Linq;
using Data.Models;
using DataBrokerClient.DataProvider;
using Server.Reporting.ResultsProviders;

namespace Server.Reporting {
	public class ApplicationDataProvider : IResultsProvider {
		private readonly Func<IEnumerable<Application>> _source;

		public ApplicationDataProvider(Func<IEnumerable<Application>> source) {
			_source = source;
		}

		public ReportResults GetResults() {
			if (_source == null) {
				return ReportResults.EmptyResults;
			}

			return new ReportResults(
				"applications",
				new[] { "id", "host", "user", "path", "common_id", "time" },
				_source().Select(
					application => new ResultRow(
						               new object[] {
							                            application.Id,
							                            application.Host,
							                            application.User,
							                            application.Path,
							                            application.CommonId,
							                            application.Time.ToString("yyyy-MM-ddTHH:mm:ssZ")
						                            }
							               )
						)
				);
		}
	}
}
