using System;
using System.Collections.Generic;
using System.Linq;
using Data.Models;
using DataBrokerClient.DataProvider;
using Server.Reporting.ResultsProviders;

namespace Server.Reporting
{
	public class CommonIdToGroupDataProvider : IResultsProvider
	{
		private readonly Func<IEnumerable<CommonIdToGroup>> _source;

		public CommonIdToGroupDataProvider(Func<IEnumerable<CommonIdToGroup>> source)
		{
			_source = source;
		}

		public ReportResults GetResults()
		{
			if (_source == null)
			{
				return ReportResults.EmptyResults;
			}

			return new ReportResults(
				"common_id_to_group",
				new[]
				{
					"id", "common_id", "group_id"
				},
				_source().Select(g => new ResultRow(new object[] { g.Id, g.CommonId, g.GroupId }))
			);
		}
	}
}
