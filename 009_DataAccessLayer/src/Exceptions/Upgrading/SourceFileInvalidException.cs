/*
 * Serializable exception for an invalid source file. Its single-string constructor takes the file
 * path, so "a.db" gives "File at path 'a.db' was not valid".
 */
namespace DataAccessLayer.Exceptions.Upgrading
{
	using System;
	using System.Runtime.Serialization;

	[Serializable]
	public class SourceFileInvalidException : Exception
	{
		public SourceFileInvalidException()
			: base()
		{ }

		public SourceFileInvalidException(string filePath)
			: base(string.Format("File at path '{0}' was not valid", filePath))
		{ }

		public SourceFileInvalidException(string message, Exception inner)
			: base(message, inner)
		{ }

		protected SourceFileInvalidException(SerializationInfo info, StreamingContext context)
			: base(info, context)
		{ }
	}
}
