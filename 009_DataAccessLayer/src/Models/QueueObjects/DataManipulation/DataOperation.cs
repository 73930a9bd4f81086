/*
 * Queue object for a single-row write, where a nonzero RowID makes it an update of that row and
 * zero makes it an insert. GetCommandString turns the table and the parameter keys into SQL that
 * uses @-named placeholders. DatasourceID 0 means the active datasource.
 */
namespace DataAccessLayer.Models.QueueObjects.DataManipulation
{
	using System;
	using System.Collections.Generic;
	using System.Linq;

	public class DataOperation : IQueueObject, IDataOperation
	{
		public ObjectTypes ObjectType => ObjectTypes.DataOperation;

		public Dictionary<string, object> Parameters { get; set; }

		public string Table { get; set; }

		public long RowID { get; set; }

		public int ReturnedRowId { get; set; }

		public int DatasourceID { get; set; }

		public DataOperationCallbackDelegate DataOperationCallback { get; set; }

		public DataOperation()
		{
			this.Parameters = new Dictionary<string, object>();
			this.DatasourceID = 0;
			this.RowID = 0;
			this.DataOperationCallback = null;
		}

		/// <summary>
		/// The supplied dictionary is stored as given, not copied, and the callback is left at its
		/// default of null.
		/// </summary>
		public DataOperation(string table, Dictionary<string, object> param, int datasourceID = 0)
		{
			this.Parameters = param;
			this.DatasourceID = datasourceID;
			this.Table = table;
			this.RowID = 0;
		}

		public bool IsUpdate()
		{
			return (this.RowID != 0);
		}

		public bool IsTargetedAtActiveDatasource()
		{
			return (this.DatasourceID == 0);
		}

		public bool IsValid()
		{
			return !string.IsNullOrEmpty(this.Table) && this.Parameters.Count > 0;
		}

		public string GetCommandString()
		{
			string commandString;

			List<string> columnRefs = new List<string>();
			List<string> encoded = new List<string>();

			foreach (var col in this.Parameters)
			{
				var newName = string.Format("@{0}", col.Key);
				columnRefs.Add(newName);
				encoded.Add(string.Format("{0} = {1}", col.Key, newName));
			}

			if (IsUpdate())
			{
				var partSelect = String.Join(", ", encoded.ToArray());
				commandString = string.Format("UPDATE {0} SET {1} WHERE Id = {2}", Table, partSelect, RowID);
			}
			else
			{
				// The column list and the placeholder list both follow the dictionary's own
				// enumeration order, so each column stays paired with its own placeholder.
				var partOne = String.Join(", ", this.Parameters.Keys.ToArray());
				var partTwo = String.Join(", ", columnRefs.ToArray());

				commandString = string.Format("INSERT INTO {0} ({1}) VALUES ({2})", Table, partOne, partTwo);
			}

			return commandString;
		}
	}
}
