/*
 * Serializable exception for a corrupted provider, with the standard message, inner-exception and
 * deserialization constructors.
 */
namespace DataAccessLayer.Exceptions.Warehousing
{
	using System;
	using System.Runtime.Serialization;
	
	[Serializable]
	public class ProviderCorruptionException : Exception
	{
		public ProviderCorruptionException()
			: base()
		{ }

		public ProviderCorruptionException(string message)
			: base(message)
		{ }

		public ProviderCorruptionException(string message, Exception inner)
			: base(message, inner)
		{ }

		protected ProviderCorruptionException(SerializationInfo info, StreamingContext context)
			: base(info, context)
		{ }
	}
}
