/*
 * Serializable exception for a schema object that cannot be found, with the standard constructors
 * and one that builds its message from two names.
 */
namespace DataAccessLayer.Exceptions.Connection.Abstraction
{
	using System;
	using System.Runtime.Serialization;

	[Serializable]
	public class SchemaObjectNotFound : Exception
	{
		public SchemaObjectNotFound()
			: base()
		{ }

		/// <summary>
		/// The container comes first and the missing object second, but the message names them in
		/// the opposite order: ("Tables", "Users") gives "Schema object 'Users' could not be found
		/// in 'Tables'".
		/// </summary>
		public SchemaObjectNotFound(string objIn, string objLookingFor)
			: base(string.Format("Schema object '{0}' could not be found in '{1}'", objLookingFor, objIn))
		{ }

		public SchemaObjectNotFound(string message)
			: base(message)
		{ }

		public SchemaObjectNotFound(string message, Exception inner)
			: base(message, inner)
		{ }

		protected SchemaObjectNotFound(SerializationInfo info, StreamingContext context)
			: base(info, context)
		{ }
	}
}
