/*
 * Serializable exception for a bad schema object argument, with the standard message,
 * inner-exception and deserialization constructors.
 */
namespace DataAccessLayer.Exceptions.Connection.Abstraction
{
	using System;
	using System.Runtime.Serialization;

	[Serializable]
	public class SchemaObjectArgument : Exception
	{
		public SchemaObjectArgument()
			: base()
		{ }

		public SchemaObjectArgument(string message)
			: base(message)
		{ }

		public SchemaObjectArgument(string message, Exception inner)
			: base(message, inner)
		{ }

		protected SchemaObjectArgument(SerializationInfo info, StreamingContext context)
			: base(info, context)
		{ }
	}
}
