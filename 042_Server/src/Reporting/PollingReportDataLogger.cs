using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Threading;
using DataBrokerClient.DataProvider;
using log4net;

namespace Server.Reporting {
	public class PollingReportDataLogger {
		private const Int32 MaxRowsLogged = 15;
		private static readonly ILog ReportingLogger = LogManager.GetLogger("ReportingLogger");
		private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);
		private readonly Timer _timer;
		private readonly IDataProvider _dataProvider;

		public PollingReportDataLogger(IDataProvider dataProvider) {
			_dataProvider = dataProvider;

			_timer = new Timer(
				o => {
					TimerExpired();
				}
			);

			_timer.Change(Timeout.Infinite, Timeout.Infinite);
		}

		public void Start() {
			Log.Info("Starting PollingReportDataLogger");
			StartTimer();
		}

		public void Stop() {
			Log.Info("Stopping PollingReportDataLogger");
			_timer.Change(Timeout.Infinite, Timeout.Infinite);
		}

		public void TimerExpired() {
			LogData(_dataProvider.GetResults("capture_severities"));
			LogData(_dataProvider.GetResults("capture_types"));
			LogData(_dataProvider.GetResults("capture_statuses"));
			LogData(_dataProvider.GetResults("group_types"));
			LogData(_dataProvider.GetResults("roles"));
			LogData(_dataProvider.GetResults("configuration"));
			LogData(_dataProvider.GetResults("groups"));
			LogData(_dataProvider.GetResults("users"));
			LogData(_dataProvider.GetResults("users_to_groups"));
			LogData(_dataProvider.GetResults("screenshots"));
			LogData(_dataProvider.GetResults("recordings"));
			LogData(_dataProvider.GetResults("captures"));
			LogData(_dataProvider.GetResults("windows"));
			LogData(_dataProvider.GetResults("websites"));
			LogData(_dataProvider.GetResults("applications"));
			LogData(_dataProvider.GetResults("common_id_to_groups"));

			StartTimer();
		}

		private void StartTimer() {
			_timer.Change((int)TimeSpan.FromSeconds(5).TotalMilliseconds, Timeout.Infinite);
		}

		private static void LogData(ReportResults data) {
			var rows = data.Rows.Count();
			ReportingLogger.InfoFormat(
				"Read: Showing {0}/{1} rows\n[{2}]\n{3}\n{4}\n",
				Math.Min(rows, MaxRowsLogged), // rows included
				rows,
				data.Name,
				FormatColumns(data.Columns),
				FormatRows(data.Rows)
			);
		}

		private static String FormatColumns(IEnumerable<String> columns) {
			return String.Join(",\t ", columns);
		}

		private static String FormatRows(IEnumerable<IResultRow> rows) {
			var trimmed = rows.ToList();
			if (trimmed.Count() > MaxRowsLogged) {
				trimmed = trimmed.Skip(trimmed.Count() - MaxRowsLogged).ToList();
			}
			return String.Join("\n", trimmed.Select(row => String.Join(",\t ", row.Data)));
		}
	}
}
