/*
 * Event payload for a finished query, giving the SQL text, the overall execution time as a long,
 * how many datasources answered, and the number of rows returned.
 */
namespace DataAccessLayer.EventArgs
{
	using System;

	public class QueryCompleteEventArgs : EventArgs
	{
		public string SQLCommand { get; set; }

		public long OverallExecutionTime { get; set; }

		public int NumberOfRespondingDatasources { get; set; }

		public int RowCount { get; set; }

		public QueryCompleteEventArgs() : base()
		{ }

		public QueryCompleteEventArgs(string command, long timing, int responders, int rowCount)
		{
			SQLCommand = command;
			OverallExecutionTime = timing;
			NumberOfRespondingDatasources = responders;
			RowCount = rowCount;
		}
	}
}
