/*
 * Serializable exception for an invalid connection type, with the standard message and
 * inner-exception constructors plus the protected one the runtime uses to rebuild it from
 * serialized data.
 */
namespace DataAccessLayer.Exceptions.Connection.Abstraction
{
	using System;
	using System.Runtime.Serialization;
	
	[Serializable]
	public class InvalidConnectionTypeException : Exception
	{
		public InvalidConnectionTypeException()
			: base()
		{ }

		public InvalidConnectionTypeException(string message)
			: base(message)
		{ }

		public InvalidConnectionTypeException(string message, Exception inner)
			: base(message, inner)
		{ }

		protected InvalidConnectionTypeException(SerializationInfo info, StreamingContext context)
			: base(info, context)
		{ }
	}
}
