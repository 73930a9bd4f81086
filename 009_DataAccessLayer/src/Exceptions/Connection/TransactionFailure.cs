/*
 * Serializable exception for a failed transaction, with the standard message, inner-exception and
 * deserialization constructors.
 */
namespace DataAccessLayer.Exceptions.Connection
{
	using System;
	using System.Runtime.Serialization;

	[Serializable]
	public class TransactionFailure : Exception
	{
		public TransactionFailure()
			: base()
		{ }

		public TransactionFailure(string message)
			: base(message)
		{ }

		public TransactionFailure(string message, Exception inner)
			: base(message, inner)
		{ }

		protected TransactionFailure(SerializationInfo info, StreamingContext context)
			: base(info, context)
		{ }
	}
}
