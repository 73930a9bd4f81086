using System;
using System.Collections.Generic;
using System.Linq;
using Data.PseudoModels;
using DataBrokerClient.DataProvider;
using Server.Reporting.ResultsProviders;
using Utilities;

namespace Server.Reporting {
	public class ScreenshotDataProvider : IResultsProvider {
		private readonly Func<IEnumerable<Screenshot>> _source;

		public ScreenshotDataProvider(Func<IEnumerable<Screenshot>> source) {
			_source = source;
		}

		public ReportResults GetResults() {
			if (_source == null) {
				return ReportResults.EmptyResults;
			}

			return new ReportResults(
				"screenshots",
				new[] { "id", "location", "hash" },
				_source().Select(
					screenshot => new ResultRow(
						new object[] {
							screenshot.Id,
							screenshot.Location,
							ByteArrayConverter.ToHexString(screenshot.Hash)
						}
						)
					)
				);
		}
	}
}
