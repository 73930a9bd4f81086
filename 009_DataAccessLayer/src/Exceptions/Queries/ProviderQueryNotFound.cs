/*
 * Serializable exception for a provider that cannot be found. Its single-string constructor takes
 * the provider name and puts it into the message.
 */
namespace DataAccessLayer.Exceptions.Queries
{
	using System;
	using System.Runtime.Serialization;

	[Serializable]
	public class ProviderQueryNotFound : Exception
	{
		public ProviderQueryNotFound()
			: base()
		{ }

		public ProviderQueryNotFound(string provider)
			: base(string.Format("Provider '{0}' was not found", provider))
		{ }

		public ProviderQueryNotFound(string message, Exception inner)
			: base(message, inner)
		{ }

		protected ProviderQueryNotFound(SerializationInfo info, StreamingContext context)
			: base(info, context)
		{ }
	}
}
