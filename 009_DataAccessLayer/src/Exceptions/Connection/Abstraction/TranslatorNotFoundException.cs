/*
 * Serializable exception for a missing translator. Its single-string constructor takes the
 * provider name and builds the message from it, so "SQLite" gives "Translator named 'SQLite' could
 * not be found".
 */
namespace DataAccessLayer.Exceptions.Connection.Abstraction
{
	using System;
	using System.Runtime.Serialization;
	
	[Serializable]
	public class TranslatorNotFoundException : Exception
	{
		public TranslatorNotFoundException()
			: base()
		{ }

		public TranslatorNotFoundException(string translatorProvider)
			: base(string.Format("Translator named '{0}' could not be found", translatorProvider))
		{ }

		public TranslatorNotFoundException(string message, Exception inner)
			: base(message, inner)
		{ }

		protected TranslatorNotFoundException(SerializationInfo info, StreamingContext context)
			: base(info, context)
		{ }
	}
}
