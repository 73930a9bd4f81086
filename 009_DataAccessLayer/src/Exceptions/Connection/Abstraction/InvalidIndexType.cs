/*
 * Exception for an invalid index type, offering the empty, message-only and
 * message-with-inner-exception constructors.
 */
namespace DataAccessLayer.Exceptions.Connection.Abstraction
{
	using System;

	[Serializable]
	public class InvalidIndexType : Exception
	{
		public InvalidIndexType()
			: base()
		{ }

		public InvalidIndexType(string message)
			: base(message)
		{ }

		public InvalidIndexType(string message, Exception inner)
			: base(message, inner)
		{ }
	}
}
