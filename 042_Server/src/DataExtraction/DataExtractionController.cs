/*
 * Exposes a connection-service GET route that starts the data extraction service on demand and
 * answers with a success response.
 */
using ConnectionServiceClient;
using log4net;
using System.Reflection;

namespace Server.DataExtraction
{
    public class DataExtractionController
    {
        private static readonly ILog Log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);
        private readonly IDataExtractionService _dataExtractionService;

        public DataExtractionController(IDataExtractionService dataExtractionService)
        {
            _dataExtractionService = dataExtractionService;
        }

        [ConnectionServiceGet("data-extraction/start-now")]
        public ApiResponse StartExtraction()
        {
            Log.Info("Starting data extraction");
            // Success is reported as soon as Start returns; no outcome of the extraction itself is
            // checked.
            _dataExtractionService.Start();

            return ApiResponse.Successful("Started the Data extraction service", "Success", "response.success");
        }
    }
}
