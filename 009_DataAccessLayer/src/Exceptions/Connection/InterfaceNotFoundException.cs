/*
 * Serializable exception that ConnectionFactory throws when no provider is registered under the
 * requested name. The single-string constructor puts that name into the message.
 */
namespace DataAccessLayer.Exceptions.Connection
{
	using System;
	using System.Runtime.Serialization;
	
	[Serializable]
	public class InterfaceNotFoundException : Exception
	{
		public InterfaceNotFoundException()
			: base()
		{ }

		public InterfaceNotFoundException(string dbInterface)
			: base(string.Format("Database interface '{0}' not found", dbInterface))
		{ }

		public InterfaceNotFoundException(string message, Exception inner)
			: base(message, inner)
		{ }

		protected InterfaceNotFoundException(SerializationInfo info, StreamingContext context)
			: base(info, context)
		{ }
	}
}
