/*
 * Adapts a factory delegate to IDataProviderBuilder. The constructor stores the delegate, and each
 * Build call passes its four arguments to that delegate unchanged and returns the writer it
 * creates.
 */
using System;
using Newtonsoft.Json.Linq;

namespace DataBrokerClient.Client
{
    public class DataProviderBuilder : IDataProviderBuilder
    {
        private readonly Func<DataWithEmptyEntry<JObject>, int, int, ITimeChecker, ISizeLimitedDataWriter> _buildAction;
        public DataProviderBuilder(Func<DataWithEmptyEntry<JObject>, int, int, ITimeChecker, ISizeLimitedDataWriter> buildAction)
        {
            _buildAction = buildAction;
        }

        /// <summary>
        /// The delegate decides the concrete writer type, so one class covers every format that
        /// StreamableDataProviderFactory offers.
        /// </summary>
        public ISizeLimitedDataWriter Build(DataWithEmptyEntry<JObject> data, int maxMessageSize, int maxChunkSize, ITimeChecker checker)
        {
            return _buildAction.Invoke(data, maxMessageSize, maxChunkSize, checker);
        }
    }
}
