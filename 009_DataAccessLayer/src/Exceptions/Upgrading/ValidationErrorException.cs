/*
 * Serializable exception for a validation error, with the standard message, inner-exception and
 * deserialization constructors.
 */
namespace DataAccessLayer.Exceptions.Upgrading
{
	using System;
	using System.Runtime.Serialization;

	[Serializable]
	public class ValidationErrorException : Exception
	{
		public ValidationErrorException()
			: base()
		{ }

		public ValidationErrorException(string message)
			: base(message)
		{ }

		public ValidationErrorException(string message, Exception inner)
			: base(message, inner)
		{ }

		protected ValidationErrorException(SerializationInfo info, StreamingContext context)
			: base(info, context)
		{ }
	}
}
