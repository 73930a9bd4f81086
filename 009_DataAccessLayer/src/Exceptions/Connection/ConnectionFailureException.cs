/*
 * Serializable exception for a failed connection, with the standard message, inner-exception and
 * deserialization constructors.
 */
namespace DataAccessLayer.Exceptions.Connection
{
	using System;
	using System.Runtime.Serialization;
	
	[Serializable]
	public class ConnectionFailureException : Exception
	{
		public ConnectionFailureException()
			: base()
		{ }

		public ConnectionFailureException(string message)
			: base(message)
		{ }

		public ConnectionFailureException(string message, Exception inner)
			: base(message, inner)
		{ }

		protected ConnectionFailureException(SerializationInfo info, StreamingContext context)
			: base(info, context)
		{ }
	}
}
