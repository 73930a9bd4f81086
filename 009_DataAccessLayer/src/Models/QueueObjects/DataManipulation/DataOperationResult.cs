/*
 * Holds the row ID produced by a single data operation.
 */
namespace DataAccessLayer.Models.QueueObjects.DataManipulation
{
	internal class DataOperationResult : IDataOperationResult
	{
		public int ReturnedRowId { get; set; }

		public DataOperationResult(int rowId)
		{
			this.ReturnedRowId = rowId;
		}
	}
}
