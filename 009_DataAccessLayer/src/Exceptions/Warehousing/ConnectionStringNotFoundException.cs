/*
 * Serializable exception for a missing connection string. Its single-string constructor takes the
 * connection string's name and puts it into the message.
 */
namespace DataAccessLayer.Exceptions.Warehousing
{
	using System;
	using System.Runtime.Serialization;
	
	[Serializable]
	public class ConnectionStringNotFoundException : Exception
	{
		public ConnectionStringNotFoundException()
			: base()
		{ }

		public ConnectionStringNotFoundException(string connstring)
			: base(string.Format("Connection string '{0}' not found", connstring))
		{ }

		public ConnectionStringNotFoundException(string message, Exception inner)
			: base(message, inner)
		{ }

		protected ConnectionStringNotFoundException(SerializationInfo info, StreamingContext context)
			: base(info, context)
		{ }
	}
}
