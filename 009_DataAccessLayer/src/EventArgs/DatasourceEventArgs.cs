/*
 * Event payload naming the datasource that an event concerns.
 */
namespace DataAccessLayer.EventArgs
{
	using System;

	public class DatasourceEventArgs : System.EventArgs
	{
		public string DatasourceName { get; set; }

		public DatasourceEventArgs(string datasourceName)
		{
			DatasourceName = datasourceName;
		}
	}
}
