/*
 * Carries the outcome of a data operation to event handlers: the target table, whether it
 * succeeded, whether it was bulk or an update, and how many operations it covered.
 */
namespace DataAccessLayer.EventArgs
{
	using System;
	using Models.QueueObjects.DataManipulation;

	public class DataOperationEventArgs : EventArgs
	{
		public string Table { get; set; }

		public bool IsBulkOperation { get; set; }

		/// <summary>
		/// DatasourceID 0 is the constructor default, and it counts as "no datasource given", so an
		/// ID of 0 can never be reported as specified.
		/// </summary>
		public bool IsDatasourceSpecified => (this.DatasourceID != 0);

		public int DatasourceID { get; set; }

		public int OperationCount { get; set; }

		public bool IsUpdateOperation { get; set; }

		public bool IsSuccess { get; set; }

		public DataOperationEventArgs(string table, bool isSuccess, bool isBulk = false, int operationCount = 1, bool isUpdate = false, int datasourceID = 0)
		{
			this.Table = table;
			this.IsSuccess = isSuccess;
			this.IsBulkOperation = isBulk;
			this.OperationCount = operationCount;
			this.IsUpdateOperation = isUpdate;
			this.DatasourceID = datasourceID;
		}
	}
}
