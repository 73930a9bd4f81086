/*
 * Serializable exception for a datasource that is unusable. Overloads name the datasource by
 * string or by ID and can include the State that made it invalid.
 */
namespace DataAccessLayer.Exceptions.Warehousing
{
	using System;
	using System.Runtime.Serialization;
	using Models.Datasources;

	[Serializable]
	public class DatasourceNotValidException : Exception
	{
		public DatasourceNotValidException()
			: base()
		{ }

		public DatasourceNotValidException(string datasource)
			: base(string.Format("Datasource '{0}' is invalid", datasource))
		{ }

		/// <summary>
		/// State is formatted into the message through its string form, and the ID overload below
		/// shares the same wording, so the message does not show whether a name or an ID was
		/// passed.
		/// </summary>
		public DatasourceNotValidException(string datasource, State invalidState)
			: base(string.Format("Datasource '{0}' is in state '{1}' which is invalid for the current operation", datasource, invalidState))
		{ }
		
		public DatasourceNotValidException(int datasourceID, State invalidState)
			: base(string.Format("Datasource '{0}' is in state '{1}' which is invalid for the current operation", datasourceID, invalidState))
		{ }

		public DatasourceNotValidException(string message, Exception inner)
			: base(message, inner)
		{ }

		protected DatasourceNotValidException(SerializationInfo info, StreamingContext context)
			: base(info, context)
		{ }
	}
}
