/*
 * Serializable exception for a missing datasource, which can be named either by a string or by an
 * integer ID.
 */
namespace DataAccessLayer.Exceptions.Warehousing
{
	using System;
	using System.Runtime.Serialization;
	
	[Serializable]
	public class DatasourceNotFoundException : Exception
	{
		public DatasourceNotFoundException()
			: base()
		{ }

		public DatasourceNotFoundException(string datasource)
			: base(string.Format("Datasource '{0}' not found", datasource))
		{ }

		/// <summary>
		/// The int overload changes the message wording, so 7 gives "Datasource ID: '7' not found".
		/// </summary>
		public DatasourceNotFoundException(int datasourceID)
			: base(string.Format("Datasource ID: '{0}' not found", datasourceID))
		{ }

		public DatasourceNotFoundException(string message, Exception inner)
			: base(message, inner)
		{ }

		protected DatasourceNotFoundException(SerializationInfo info, StreamingContext context)
			: base(info, context)
		{ }
	}
}
