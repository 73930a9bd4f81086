using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Threading;
using log4net;

namespace Server.Reporting {
	public class PollingDataImporter : IDisposable {
		private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

		private readonly Timer _timer;
		private readonly List<IDataImporter> _importers;
		private readonly Object _timerLock = new Object();
		private Boolean _disposing;

		public PollingDataImporter(IEnumerable<IDataImporter> importers) {
			_importers = importers.ToList();

			_timer = new Timer(
				o => {
					TimerExpired();
				}
			);

			// Timer is immediately stopped until poller is started
			_timer.Change(Timeout.Infinite, Timeout.Infinite);
		}

		public void TimerExpired() {
			_importers.ForEach(importer => importer.ImportData());
			StartTimer();
		}

		public void Start() {
			Log.Info("Starting PollingDataImporter");
			StartTimer();
		}

		public void Stop() {
			lock (_timerLock) {
				Log.Info("Stopping PollingDataImporter");
				if (_disposing) return;
				_timer.Change(Timeout.Infinite, Timeout.Infinite);
			}
		}

		private void StartTimer() {
			lock (_timerLock) {
				if (_disposing) return;
				_timer.Change((int)TimeSpan.FromMinutes(1).TotalMilliseconds, Timeout.Infinite);
			}
		}

		public void Dispose() {
			Log.Info("Disposing PollingDataImporter");
			if (_disposing) return;
			lock (_timerLock) {
				Stop();
				_disposing = true;
				_timer.Dispose();
			}
		}
	}
}
