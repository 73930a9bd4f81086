using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;
using DataBrokerClient.DataProvider;
using Newtonsoft.Json.Linq;

namespace Server.DataExtraction
{
    /// <summary>
    /// IDataExtractionApiService is responsible for sending source data or source data status out of Taltetra
    /// </summary>
    public interface IDataExtractionApiService
    {
        Task<SettingsResponse> GetSettings();

        Task<T> GetSourceStatus<T>(string source);

        Task<List<string>> GetDataSourcesToExport();

        Task SendData(string source, IEnumerable<JObject> sourceData, CancellationToken cancellationToken, IDataProvider dataProvider);
    }
}
