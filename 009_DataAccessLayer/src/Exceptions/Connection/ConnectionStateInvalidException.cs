/*
 * Serializable exception for a connection found in an unusable state, with the standard message,
 * inner-exception and deserialization constructors.
 */
namespace DataAccessLayer.Exceptions.Connection
{
	using System;
	using System.Runtime.Serialization;
	
	[Serializable]
	public class ConnectionStateInvalidException : Exception
	{
		public ConnectionStateInvalidException()
			: base()
		{ }

		public ConnectionStateInvalidException(string message)
			: base(message)
		{ }

		public ConnectionStateInvalidException(string message, Exception inner)
			: base(message, inner)
		{ }

		protected ConnectionStateInvalidException(SerializationInfo info, StreamingContext context)
			: base(info, context)
		{ }
	}
}
