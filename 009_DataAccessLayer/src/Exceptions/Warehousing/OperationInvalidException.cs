/*
 * Serializable exception for an invalid operation; its parameterless constructor supplies the
 * message "Operation is invalid".
 */
namespace DataAccessLayer.Exceptions.Warehousing
{
	using System;
	using System.Runtime.Serialization;
	
	[Serializable]
	public class OperationInvalidException : Exception
	{
		public OperationInvalidException()
			: base("Operation is invalid")
		{ }

		public OperationInvalidException(string message)
			: base(message)
		{ }

		public OperationInvalidException(string message, Exception inner)
			: base(message, inner)
		{ }

		protected OperationInvalidException(SerializationInfo info, StreamingContext context)
			: base(info, context)
		{ }
	}
}
