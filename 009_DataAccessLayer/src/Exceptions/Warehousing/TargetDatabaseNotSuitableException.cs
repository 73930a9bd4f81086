/*
 * Serializable exception for a target database judged unsuitable, with the standard message,
 * inner-exception and deserialization constructors.
 */
namespace DataAccessLayer.Exceptions.Warehousing
{
	using System;
	using System.Runtime.Serialization;
	
	[Serializable]
	public class TargetDatabaseNotSuitableException : Exception
	{
		public TargetDatabaseNotSuitableException()
			: base()
		{ }

		public TargetDatabaseNotSuitableException(string message)
			: base(message)
		{ }

		public TargetDatabaseNotSuitableException(string message, Exception inner)
			: base(message, inner)
		{ }

		protected TargetDatabaseNotSuitableException(SerializationInfo info, StreamingContext context)
			: base(info, context)
		{ }
	}
}
