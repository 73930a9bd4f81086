using System;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Threading.Tasks;
using DataBrokerClient.DataProvider;
using log4net;
using Newtonsoft.Json.Linq;

namespace Server.DataExtraction
{
    /// <summary>
    /// One extraction: when the endpoint's settings have it enabled, each source the endpoint asks for is read from the
    /// data provider and sent, row by row as JSON objects of its columns. CancelTimeout ends the extraction under way.
    /// </summary>
    public class DataExtractionService : IDataExtractionService
    {
        private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);
        private readonly IDataExtractionApiService _api;
        private readonly IDataProvider _dataProvider;
        private CancellationTokenSource _cancellation = new CancellationTokenSource();

        public DataExtractionService(IDataExtractionApiService api, IDataProvider dataProvider)
        {
            _api = api;
            _dataProvider = dataProvider;
        }

        public Task Start()
        {
            var cancellation = _cancellation = new CancellationTokenSource();
            return Task.Run(() => Extract(cancellation.Token));
        }

        public void CancelTimeout()
        {
            _cancellation.Cancel();
        }

        private async Task Extract(CancellationToken token)
        {
            try
            {
                if (!(await _api.GetSettings()).Enabled)
                {
                    Log.Info("Data extraction is not enabled");
                    return;
                }

                foreach (var source in await _api.GetDataSourcesToExport())
                {
                    if (token.IsCancellationRequested)
                        return;

                    var results = _dataProvider.GetResults(source);
                    var columns = results.Columns.ToList();
                    var rows = results.Rows.Select(row => new JObject(columns.Zip(row.Data, (column, value) => new JProperty(column, value))));
                    await _api.SendData(source, rows, token, _dataProvider);
                }
            }
            catch (Exception ex)
            {
                Log.Error("Data extraction failed", ex);
            }
        }
    }
}
