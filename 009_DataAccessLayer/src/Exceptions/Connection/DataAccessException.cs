/*
 * Serializable exception for data-level failures, with the standard constructors plus one that
 * wraps only an inner exception.
 */
namespace DataAccessLayer.Exceptions.Connection
{
	using System;
	using System.Runtime.Serialization;
	
	[Serializable]
	public class DataAccessException : Exception
	{
		public DataAccessException()
			: base()
		{ }

		public DataAccessException(string message)
			: base(message)
		{ }

		/// <summary>
		/// When only the inner exception is given, the fixed message "Data level exception" is used
		/// in its place.
		/// </summary>
		public DataAccessException(Exception inner)
			: base("Data level exception", inner)
		{ }

		public DataAccessException(string message, Exception inner)
			: base(message, inner)
		{ }

		protected DataAccessException(SerializationInfo info, StreamingContext context)
			: base(info, context)
		{ }
	}
}
