using System;
using log4net;

namespace Server.Reporting.ResultsProviders {
	public class GroupSourcePersister : IDataImporter {
		private readonly Action _updateGroups;

		public GroupSourcePersister(Action updateGroups) {
			_updateGroups = updateGroups;
		}

		public void ImportData() {
			_updateGroups?.Invoke();
		}
	}
}
