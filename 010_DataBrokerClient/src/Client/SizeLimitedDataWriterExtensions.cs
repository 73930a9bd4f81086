/*
 * Helpers for the writers: UTF-8 encoding of strings, and a runner for a queue of stream steps.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using Newtonsoft.Json.Linq;

namespace DataBrokerClient.Client
{
	public static class SizeLimitedDataWriterExtensions
	{
		public static byte[] ToUtf8(this string data)
		{
			return Encoding.UTF8.GetBytes(data);
		}

		/// <summary>
		/// Runs the queued steps in order and removes each one that returns true. A step that
		/// returns false stays at the front, so the next call starts with it again.
		/// </summary>
		public static void ExecuteUntilInterrupted(this Queue<Func<Stream, bool>> executionQueue, Stream stream)
		{
			while (executionQueue.Count > 0 && executionQueue.Peek().Invoke(stream))
			{
				executionQueue.Dequeue();
			}
		}
	}
}
