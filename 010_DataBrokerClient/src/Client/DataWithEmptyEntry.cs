/*
 * Pairs a row sequence with a separate empty entry of the same type. The parameterless constructor
 * supplies an empty list and a new default instance.
 */
using System.Collections.Generic;

namespace DataBrokerClient.Client
{
    public class DataWithEmptyEntry<T> where T : new()
    {
        public IEnumerable<T> Data { get; set; }
        public T Empty { get; set; }

        public DataWithEmptyEntry()
        {
            Data = new List<T>();
            Empty = new T();
        }

        public DataWithEmptyEntry(IEnumerable<T> data, T empty)
        {
            Data = data;
            Empty = empty;
        }
    }
}
