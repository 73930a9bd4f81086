/*
 * Turns a source's JSON items into text one item at a time for streaming. Each Next call advances
 * a single enumerator and returns that item as JSON, with a leading comma after the first item. It
 * returns null once the items run out. When there are no items at all, the Empty entry is returned
 * once so the array still holds one element.
 */
using System;
using System.Collections;
using System.IO;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace DataBrokerClient.Client
{
	public class PagingJsonSerializer : IPagingDataSerializer
	{
		private readonly IEnumerator _current;
		private readonly DataWithEmptyEntry<JObject> _data;

		public bool FirstItem { get; private set; }

		public PagingJsonSerializer(DataWithEmptyEntry<JObject> sourceData)
		{
			if (sourceData == null)
			{
				throw new ArgumentNullException(nameof(sourceData));
			}
			_data = sourceData;
			_current = sourceData.Data.GetEnumerator();
			FirstItem = true;
		}

		public string Next()
		{
			if (_current.MoveNext())
			{
				return SerialiseItem(_current.Current);
			}

			// Example: with zero items, the first call returns Empty without a comma and clears
			// FirstItem, so the second call returns null.
			if (FirstItem)
			{
				return SerialiseItem(_data.Empty);
			}

			return null;
		}

		private string SerialiseItem(object currentItem)
		{
			var serialiser = new JsonSerializer();

			using (var stringWriter = new StringWriter())
			{
				serialiser.Serialize(stringWriter, currentItem);
				if (FirstItem)
				{
					FirstItem = false;
					return $"{stringWriter}";
				}
				else
				{
					return $",{stringWriter}";
				}
			}
		}
	}
}
