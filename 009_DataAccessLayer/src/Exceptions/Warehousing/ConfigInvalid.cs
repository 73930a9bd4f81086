/*
 * Serializable exception for invalid configuration, with the standard message, inner-exception and
 * deserialization constructors.
 */
namespace DataAccessLayer.Exceptions.Warehousing {
	using System;
	using System.Runtime.Serialization;

	[Serializable]
	public class ConfigInvalid : Exception
	{
		public ConfigInvalid()
			: base()
		{ }

		public ConfigInvalid(string message)
			: base(message)
		{ }

		public ConfigInvalid(string message, Exception inner)
			: base(message, inner)
		{ }

		protected ConfigInvalid(SerializationInfo info, StreamingContext context)
			: base(info, context)
		{ }
	}
}
