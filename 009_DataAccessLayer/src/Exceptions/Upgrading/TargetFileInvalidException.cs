/*
 * Serializable exception for an invalid target file. Its single-string constructor takes the file
 * path, so "b.db" gives "File at path 'b.db' was not valid".
 */
namespace DataAccessLayer.Exceptions.Upgrading
{
	using System;
	using System.Runtime.Serialization;

	[Serializable]
	public class TargetFileInvalidException : Exception
	{
		public TargetFileInvalidException()
			: base()
		{ }

		public TargetFileInvalidException(string filePath)
			: base(string.Format("File at path '{0}' was not valid", filePath))
		{ }

		public TargetFileInvalidException(string message, Exception inner)
			: base(message, inner)
		{ }

		protected TargetFileInvalidException(SerializationInfo info, StreamingContext context)
			: base(info, context)
		{ }
	}
}
