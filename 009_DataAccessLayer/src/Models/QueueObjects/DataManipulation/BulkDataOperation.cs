/*
 * Queue object that applies one table write to many rows, with one parameter map per row.
 * DatasourceID 0 means the active datasource.
 */
namespace DataAccessLayer.Models.QueueObjects.DataManipulation
{
	using System.Collections.Generic;

	public class BulkDataOperation : IQueueObject, IDataOperation
	{
		public ObjectTypes ObjectType => ObjectTypes.BulkDataOperation;

		public List<Dictionary<string, object>> Parameters { get; private set; }

		public string Table { get; set; }

		public int DatasourceID { get; set; }

		public List<int> ReturnedRowIds { get; set; }

		public BulkDataOperation()
		{
			// Parameters and ReturnedRowIds start empty rather than null, so callers can add to
			// them straight away.
			this.Parameters = new List<Dictionary<string, object>>();
			this.ReturnedRowIds = new List<int>();
			this.DatasourceID = 0;
		}
		
		public bool IsTargetedAtActiveDatasource()
		{
			return (this.DatasourceID == 0);
		}

		public void AddParameterSet(Dictionary<string, object> paramMap)
		{
			this.Parameters.Add(paramMap);
		}

		/// <summary>
		/// OperationCount is the number of parameter maps added, so a bulk operation built from 3
		/// maps counts as 3.
		/// </summary>
		public int OperationCount()
		{
			return Parameters.Count;
		}

		public bool IsValid()
		{
			// Both a table and at least one parameter map are required.
			return (!string.IsNullOrEmpty(this.Table) && this.Parameters.Count > 0);
		}
	}
}
