/*
 * Serializable exception for a failure to resolve a schema, with the standard message,
 * inner-exception and deserialization constructors.
 */
namespace DataAccessLayer.Exceptions.Warehousing
{
	using System;
	using System.Runtime.Serialization;
	
	[Serializable]
	public class SchemaResolutionException : Exception
	{
		public SchemaResolutionException()
			: base()
		{ }

		public SchemaResolutionException(string message)
			: base(message)
		{ }

		public SchemaResolutionException(string message, Exception inner)
			: base(message, inner)
		{ }

		protected SchemaResolutionException(SerializationInfo info, StreamingContext context)
			: base(info, context)
		{ }
	}
}
