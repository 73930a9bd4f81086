/*
 * Carries a numeric error code and, for API error responses, the parsed JSON body; the
 * inner-exception constructor leaves Json null.
 */
using System;
using Newtonsoft.Json.Linq;

namespace Clever
{
	public class CleverException : Exception
	{
		public virtual int Code { get; }
		public JObject Json { get; }

		public CleverException(int code, JObject json, string message) : base(message)
		{
			Code = code;
			Json = json;
		}

		public CleverException(int code, string message, Exception inner) : base(message, inner)
		{
			Code = code;
		}
	}
}
