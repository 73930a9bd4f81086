using System.Collections.Generic;
using DataBrokerClient.Client;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace Server.DataExtraction
{
    /// <summary>
    /// Serialises one item per call as the elements of a JSON array (no empty entry when there are no items),
    /// each item passed through the interceptor first.
    /// </summary>
    public class PagingJsonSerializerWithoutEmpties : IPagingDataSerializer
    {
        private readonly string _source;
        private readonly IEnumerator<JObject> _current;
        private readonly IDataInterceptor _interceptor;
        private bool _firstItem = true;

        public PagingJsonSerializerWithoutEmpties(string source, IEnumerable<JObject> data, IDataInterceptor interceptor)
        {
            _source = source;
            _current = data.GetEnumerator();
            _interceptor = interceptor;
        }

        public string Next()
        {
            if (!_current.MoveNext())
                return null;

            var item = JsonConvert.SerializeObject(_interceptor.Transform(_source, _current.Current), Formatting.None);
            if (_firstItem)
            {
                _firstItem = false;
                return item;
            }

            return "," + item;
        }
    }
}
