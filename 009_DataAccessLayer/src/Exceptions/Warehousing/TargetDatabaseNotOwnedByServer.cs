/*
 * Serializable exception for a target database the server does not own, with the standard message,
 * inner-exception and deserialization constructors.
 */
namespace DataAccessLayer.Exceptions.Warehousing
{
	using System;
	using System.Runtime.Serialization;
	
	[Serializable]
	public class TargetDatabaseNotOwnedByServer : Exception
	{
		public TargetDatabaseNotOwnedByServer()
			: base()
		{ }

		public TargetDatabaseNotOwnedByServer(string message)
			: base(message)
		{ }

		public TargetDatabaseNotOwnedByServer(string message, Exception inner)
			: base(message, inner)
		{ }

		protected TargetDatabaseNotOwnedByServer(SerializationInfo info, StreamingContext context)
			: base(info, context)
		{ }
	}
}
