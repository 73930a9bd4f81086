using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using DataBrokerClient.DataProvider;
using Definitions;
using log4net;

namespace Server.Reporting.ResultsProviders
{
	public class EnumerationDataProvider<T> : IResultsProvider
	{
		private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);
		private readonly String _resultsName;
		private readonly String[] _columnNames;

		public EnumerationDataProvider(String resultsName)
		{
			_columnNames = EnumerationNameMapper.ColumnsFor(typeof(T));
			_resultsName = resultsName;
		}

		public ReportResults GetResults()
		{
			var resultRows = new List<ResultRow>();
			foreach (var e in Enum.GetValues(typeof(T)))
			{
				resultRows.Add(new ResultRow(new object[] { (int)e, e.ToString() }));
			}

			return new ReportResults(_resultsName, _columnNames, resultRows.ToArray());
		}

		private static class EnumerationNameMapper
		{
			public static String[] ColumnsFor(Type type)
			{
				if (type == typeof(CaptureSeverity))
				{
					return new[] { "id", "severity" };
				}
				if (type == typeof(CaptureType))
				{
					return new[] { "id", "type" };
				}
				if (type == typeof(CaptureStatus))
				{
					return new[] { "id", "status" };
				}
				if (type == typeof(GroupType))
				{
					return new[] { "id", "type" };
				}
				if (type == typeof(Role))
				{
					return new[] { "id", "role" };
				}

				return new[] { "id", "description" };
			}
		}
	}
}
