/*
 * Serializable exception for an invalid complex query. Its single-string constructor takes the
 * query's name and puts it into a fixed message.
 */
namespace DataAccessLayer.Exceptions.Queries
{
	using System;
	using System.Runtime.Serialization;

	[Serializable]
	public class ComplexQueryNotValid : Exception
	{
		public ComplexQueryNotValid()
			: base()
		{
		}

		public ComplexQueryNotValid(string queryName)
			: base(string.Format("Complex query '{0}' was not valid", queryName))
		{
		}

		public ComplexQueryNotValid(string message, Exception inner)
			: base(message, inner)
		{
		}

		protected ComplexQueryNotValid(SerializationInfo info, StreamingContext context)
			: base(info, context)
		{
		}
	}
}
