/*
 * Serializable exception for a permission problem, with the standard message, inner-exception and
 * deserialization constructors.
 */
namespace DataAccessLayer.Exceptions.Connection
{
	using System;
	using System.Runtime.Serialization;
	
	[Serializable]
	public class InvalidPermissionsException : Exception
	{
		public InvalidPermissionsException()
			: base()
		{ }

		public InvalidPermissionsException(string message)
			: base(message)
		{ }

		public InvalidPermissionsException(string message, Exception inner)
			: base(message, inner)
		{ }

		protected InvalidPermissionsException(SerializationInfo info, StreamingContext context)
			: base(info, context)
		{ }
	}
}
