/*
 * Event payload that pairs the name of a datasource which failed validation with the exception
 * describing the failure.
 */
namespace DataAccessLayer.EventArgs
{
	using System;

	public class DatasourceValidationFailureEventArgs : System.EventArgs
	{
		public string DatasourceName { get; set; }

		public Exception Failure { get; set; }

		public DatasourceValidationFailureEventArgs(string datasourceName, Exception failure)
		{
			DatasourceName = datasourceName;
			Failure = failure;
		}
	}
}
